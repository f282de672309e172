Imports System.Net.Http
Imports System.Threading
Imports Pixonix.Licensing

Namespace Licensing
    ''' <summary>
    ''' The app-wide licence holder. Created lazily on first access, for use by whichever window needs it.
    ''' Hands the <c>Pixonix.Licensing</c> client the options it needs, and gives the rest of the app three things:
    ''' <c>IsLicensed</c> (gate a feature), <c>Message</c> (show in a dialog), and <c>ActivateAsync</c> (activate a key).
    ''' Raises <see cref="Changed"/> whenever the licence state shifts.
    ''' </summary>
    ''' <remarks>
    ''' Call <see cref="StartupCheckAsync"/> once at launch. A timer starts with the first check and runs for the life of
    ''' the process, waking every half hour; when the licence is due it checks in quietly.
    ''' </remarks>
    Public NotInheritable Class AppLicense
        Implements IDisposable

        ''' <summary>
        ''' Guards _current for Current and both UseForTests overloads, so a swap and a first read
        ''' never build two instances.
        ''' </summary>
        Private Shared ReadOnly CurrentLock As New Object()

        ''' <summary>Raised whenever the licence state may have changed.</summary>
        Public Event Changed As EventHandler

        ''' <summary>The app's one <see cref="AppLicense"/>. Created on first access from the options in
        ''' <see cref="LicenseConfig"/>, or, in an unconfigured build, answers "not set up" with no client.
        ''' Use this rather than creating your own.</summary>
        Public Shared ReadOnly Property Current As AppLicense
            Get
                SyncLock CurrentLock
                    ' Built inside the lock, so concurrent first reads all get one instance. The
                    ' constructor's offline check also runs under the lock.
                    If _current Is Nothing Then _current = New AppLicense(LicenseConfig.CreateOptions())
                    Return _current
                End SyncLock
            End Get
        End Property

        ''' <summary>Pre-sets <see cref="Current"/> to report <see cref="IsLicensed"/> as a fixed value,
        ''' with nothing else wired - so a licence gate can be exercised in a unit test with no server
        ''' involved. Drops any instance built earlier, e.g., by an earlier test. Test-only; not for app code.</summary>
        Friend Shared Sub UseForTests(licensed As Boolean)
            SyncLock CurrentLock
                ' The old instance is disposed so its timer stops beating against a client nobody
                ' uses any more.
                _current?.Dispose()
                _current = New AppLicense(licensed)
            End SyncLock
        End Sub

        ''' <summary>Builds <see cref="Current"/> around a prepared <see cref="LicenseOptions"/>
        ''' (a test's fake server). Drops any instance built earlier. Test-only; not for app code.</summary>
        Friend Shared Sub UseForTests(options As LicenseOptions)
            SyncLock CurrentLock
                _current?.Dispose()
                _current = New AppLicense(options)
            End SyncLock
        End Sub

        ' How often the refresh check wakes to see whether the licence is overdue.
        Private Shared ReadOnly RefreshPeriod As TimeSpan = TimeSpan.FromMinutes(30)

        Private Shared _current As AppLicense

        Private ReadOnly _client As LicenseClient   ' Nothing in an unconfigured build, or with a fixed test answer.
        Private ReadOnly _problem As String = ""  ' the reason there's no client; shown through Message.
        Private ReadOnly _fixed As Boolean?
        Private _refresh As Timer   ' Ticks every half hour; checks in when the licence is overdue.
        ''' <summary>
        ''' Count of Run calls in flight, changed only through Interlocked. It is a count rather
        ''' than a flag, so overlapping commands keep it above zero until the last one ends.
        ''' </summary>
        Private _busy As Integer

        ' Builds the client from the given options. With none, or with options the client refuses,
        ' there's no client and the reason is kept for Message.
        Private Sub New(options As LicenseOptions)
            If options Is Nothing Then
                _problem = "Licensing is not set up in this build, so it runs unlicensed."
                Return    ' Unconfigured: _client stays Nothing and Message uses _problem.
            End If

            Try
                _client = New LicenseClient(options)
                ' Listeners get AppLicense as the sender, not the client.
                AddHandler _client.StatusChanged, Sub(sender, status) RaiseEvent Changed(Me, EventArgs.Empty)
                _client.CheckOffline()
            Catch ex As ArgumentException
                ' Configured, but badly: say plainly what's wrong and run without a client.
                _client = Nothing
                _problem = "Licensing is set up wrongly in this build: " & ex.Message
            End Try
        End Sub

        ' The test hook: answers a fixed value and talks to nobody.
        Private Sub New(licensed As Boolean)
            _fixed = licensed
        End Sub

        ' Licensed? With a fixed test answer that's settled at once; otherwise the answer comes from
        ' the client's current status. It's never waited on.
        Public ReadOnly Property IsLicensed As Boolean
            Get
                ' A fixed test answer wins. With no client the answer is False.
                Return If(_fixed.HasValue, _fixed.Value, _client IsNot Nothing AndAlso _client.Status.IsLicensed)
            End Get
        End Property

        ' True when there is a client or a fixed test answer.
        Public ReadOnly Property IsConfigured As Boolean
            Get
                Return _fixed.HasValue OrElse _client IsNot Nothing
            End Get
        End Property

        ' The client's current licence status, or Nothing when there's no client.
        Public ReadOnly Property Status As LicenseStatus
            Get
                Return _client?.Status
            End Get
        End Property

        ' A one-sentence summary of the licence state, in plain words for the window.
        Public ReadOnly Property Message As String
            Get
                If _fixed.HasValue Then Return If(_fixed.Value, "Licensed.", "Not licensed.")
                Return If(_client Is Nothing, _problem, _client.Status.Message)
            End Get
        End Property

        ' A licence command is in flight. Read from the UI thread, so a button can be disabled and a double-click ignored.
        Public ReadOnly Property IsBusy As Boolean
            Get
                ' Volatile because _busy is changed on thread-pool threads while the UI thread
                ' reads it.
                Return Volatile.Read(_busy) > 0
            End Get
        End Property

        ' Where a licence is bought, for whoever wants to offer the link.
        Public ReadOnly Property PurchaseUrl As String
            Get
                Return LicenseConfig.PurchaseUrl
            End Get
        End Property

        ''' <summary>Use of a feature prevented by lack of a licence. Throws <see cref="LicenseRequiredException"/>.</summary>
        Public Sub Require(what As String)
            If Not IsLicensed Then
                ' E.g. Require("Export") throws "Export needs a licence. Activate one under File >
                ' Licence, or buy one at " followed by PurchaseUrl.
                Throw New LicenseRequiredException($"{what} needs a licence. Activate one under File > Licence, or buy one at {PurchaseUrl}")
            End If
        End Sub

        ' The refresh timer's beat: an offline check, and, when a licence is due, an online check-in.
        Private Sub Refresh(state As Object)
            Try
                ' Runs on a thread-pool thread, first 30 minutes after the startup check and then
                ' every 30 minutes.
                _client.CheckOffline()
                ' Skipped while a user command is in flight. It is tried again on the next beat,
                ' 30 minutes later.
                If _client.IsRefreshDue AndAlso Not IsBusy Then CheckInQuietly()
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException
                ' A check landed on the app shutting down or, in tests, on the client being torn down. No importance.
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Timer first, so no new beat starts on a disposed client. A beat already running ends
            ' in Refresh's catch.
            _refresh?.Dispose()
            _client?.Dispose()
        End Sub

        ''' <summary>
        ''' Checks the licence once with the server, then starts the periodic refresh timer.
        ''' Does nothing when there's no client.
        ''' </summary>
        Public Async Function StartupCheckAsync() As Task
            If _client Is Nothing Then Return
            ' If the startup check throws, the exception reaches the caller and the timer is not
            ' started.
            Await Run(Function() _client.StartupCheckAsync()).ConfigureAwait(False)
            ' The periodic check waits until the first answer comes in; a second call starts no second timer.
            If _refresh Is Nothing Then _refresh = New Timer(AddressOf Refresh, Nothing, RefreshPeriod, RefreshPeriod)
        End Function

        ''' <summary>
        ''' Validates the licence with the server in the background and raises <see cref="Changed"/>.
        ''' Network, cancellation and shutdown errors are swallowed.
        ''' </summary>
        Private Async Sub CheckInQuietly()
            ' An exception escaping an Async Sub can't be awaited by anyone and is rethrown on the
            ' thread pool, so only the listed types are swallowed. Any other type still escapes.
            Try
                Await Run(Function() _client.ValidateAsync()).ConfigureAwait(False)
                ' After ConfigureAwait(False) this runs off the UI thread, so WPF handlers must
                ' marshal to the dispatcher. The same holds for the other commands.
                RaiseEvent Changed(Me, EventArgs.Empty)
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException
            End Try
        End Sub

        ''' <summary>
        ''' The user's activation step: sends the key to the server and hands back a sentence -
        ''' "Activated. Thank you for buying BradeZo." on success, or the server's answer when not.
        ''' </summary>
        Public Async Function ActivateAsync(key As String) As Task(Of String)
            If _client Is Nothing Then Return Message
            ' A blank key returns a prompt without calling the server or raising Changed.
            If String.IsNullOrWhiteSpace(key) Then Return "Enter the licence key from your order or the Software Vault."

            ' The key is trimmed, so " AB-12 " is sent as "AB-12". If the call throws, Changed is
            ' not raised and the exception reaches the caller.
            Dim licence = Await Run(Function() _client.ActivateAsync(key.Trim())).ConfigureAwait(False)
            RaiseEvent Changed(Me, EventArgs.Empty)
            Return If(licence.Success, "Activated. Thank you for buying BradeZo.", licence.Message)
        End Function

        ''' <summary>
        ''' Asks the server to validate the current licence and hands back a sentence: the new status
        ''' on success, or the failure's words.
        ''' </summary>
        Public Async Function ValidateAsync() As Task(Of String)
            If _client Is Nothing Then Return Message
            Dim licence = Await Run(Function() _client.ValidateAsync()).ConfigureAwait(False)
            RaiseEvent Changed(Me, EventArgs.Empty)
            ' Status is read after the validation, so it reflects the server's answer.
            Return If(licence.Success, _client.Status.Message, licence.Message)
        End Function

        ''' <summary>
        ''' Asks the server to release the activation this computer is taking up, so it might be used on
        ''' another. Success hands back "This computer has been deactivated."; failure hands back the failure's words.
        ''' </summary>
        Public Async Function DeactivateAsync() As Task(Of String)
            If _client Is Nothing Then Return Message
            Dim licence = Await Run(Function() _client.DeactivateAsync()).ConfigureAwait(False)
            RaiseEvent Changed(Me, EventArgs.Empty)
            Return If(licence.Success, "This computer has been deactivated.", licence.Message)
        End Function

        ' Runs licence work in the background, counting it as busy while it's in flight.
        Private Async Function Run(Of T)(work As Func(Of Task(Of T))) As Task(Of T)
            ' Counted before work() starts, so IsBusy covers its synchronous part too. Finally
            ' decrements even when the work throws or is cancelled.
            Interlocked.Increment(_busy)
            Try
                Return Await work().ConfigureAwait(False)
            Finally
                Interlocked.Decrement(_busy)
            End Try
        End Function
    End Class
End Namespace

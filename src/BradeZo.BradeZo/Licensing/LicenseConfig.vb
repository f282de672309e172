Imports Pixonix.Licensing

Namespace Licensing
    ''' <summary>
    ''' Everything specific about this app's licensing on the licensing server, kept in code.
    ''' <c>AppLicense</c> builds its client from <see cref="CreateOptions"/>.
    ''' </summary>
    Friend Module LicenseConfig

        ''' <summary>Where the app talks to the licensing server.</summary>
        Public Const ServerUrl As String = "https://licensing.example"

        ' The app's public key, on the server.
        Public Const PublicKey As String = "YOUR_PUBLIC_KEY"

        ' Where a licence is bought.
        Public Const PurchaseUrl As String = "https://licensing.example/product/bradezo/"

        ' The app's id on the licensing server.
        Public Const AppId As String = "YOUR_APP_ID"

        ' The products this app accepts a licence for.
        Public ReadOnly ProductIds As Integer() = {77}

        ''' <summary>True when a public key and at least one product are filled in.</summary>
        Public ReadOnly Property IsConfigured As Boolean
            Get
                ' Only the key and product list are checked. ServerUrl and AppId aren't, and any
                ' non-empty key passes.
                Return PublicKey.Length > 0 AndAlso ProductIds.Length > 0
            End Get
        End Property

        ''' <summary>The app's licensing options, filled in from here, or Nothing when this build has none -
        ''' an unconfigured build, which runs unlicensed. AppVersion is the assembly version.</summary>
        Public Function CreateOptions() As LicenseOptions
            ' Nothing makes AppLicense run without a client, showing its "not set up" message.
            If Not IsConfigured Then Return Nothing
            Dim version = GetType(LicenseConfig).Assembly.GetName().Version
            ' ProductIds is copied into a new list, so changes made through the options leave the
            ' shared array untouched.
            Return New LicenseOptions() With {
                .ServerUrl = ServerUrl,
                .PublicKey = PublicKey,
                .ProductIds = New List(Of Integer)(ProductIds),
                .AppId = AppId,
                .AppVersion = If(version Is Nothing, "", version.ToString(3))
            }
        End Function
    End Module
End Namespace

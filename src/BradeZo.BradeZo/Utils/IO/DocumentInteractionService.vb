' Shows the WPF prompts for document commands; each method blocks on a modal message box or dialog
' and turns the user's answer into a return value. ChooseRecovery builds a small window in code
' that lists the autosave candidates and returns the chosen one. The other methods wrap
' MessageBox.Show with a fixed title and icon.
Imports System.Windows
Imports System.Windows.Controls

Namespace Utils.IO

    ''' <summary>Production user-interaction adapter for document commands.</summary>
    Public NotInheritable Class DocumentInteractionService
        Implements IDocumentInteractionService, IRecoveryInteractionService

        Public Function ChooseRecovery(candidates As IReadOnlyList(Of AutosaveCandidate)) As AutosaveCandidate Implements IRecoveryInteractionService.ChooseRecovery
            ' With no candidates it shows a notice and returns Nothing without opening the picker.
            If candidates.Count = 0 Then
                MessageBox.Show("No valid autosave snapshots are available.", "BradeZo - Recovery", MessageBoxButton.OK, MessageBoxImage.Information)
                Return Nothing
            End If

            ' Each row shows the candidate's DisplayName, and the first row starts selected.
            Dim CandidateList As New ListBox With {
                .ItemsSource = candidates,
                .DisplayMemberPath = NameOf(AutosaveCandidate.DisplayName),
                .SelectedIndex = 0,
                .Margin = New Thickness(12)
            }
            ' IsDefault makes Enter press this button; IsCancel on Cancel closes the dialog with a
            ' false result on Escape or click.
            Dim Recover As New Button With {
                .Content = "Recover selected",
                .Margin = New Thickness(8),
                .Padding = New Thickness(12, 6, 12, 6),
                .IsDefault = True
            }
            Dim Cancel As New Button With {
                .Content = "Cancel",
                .Margin = New Thickness(8),
                .Padding = New Thickness(12, 6, 12, 6),
                .IsCancel = True
            }
            Dim Buttons As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right
            }
            Buttons.Children.Add(Recover)
            Buttons.Children.Add(Cancel)
            Dim Root As New DockPanel()
            ' The buttons are docked at the bottom and added first, so the list, as the last
            ' child, fills the rest of the DockPanel.
            DockPanel.SetDock(Buttons, Dock.Bottom)
            Root.Children.Add(Buttons)
            Root.Children.Add(CandidateList)

            ' The dialog is owned by and centred on the main window when one exists.
            Dim Dialog As New Window() With {
                .Title = "BradeZo - Recover Autosave",
                .Width = 700,
                .Height = 350,
                .Content = Root,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .Owner = Application.Current?.MainWindow
            }
            ' Setting DialogResult closes the window; with nothing selected the click leaves it
            ' open.
            AddHandler Recover.Click, Sub(sender, e)
                                          If CandidateList.SelectedItem IsNot Nothing Then Dialog.DialogResult = True
                                      End Sub
            ' Cancel, Escape or closing the window returns Nothing.
            Return If(Dialog.ShowDialog() = True, TryCast(CandidateList.SelectedItem, AutosaveCandidate), Nothing)
        End Function

        Public Function ConfirmSaveChanges(documentName As String) As SaveChangesChoice Implements IDocumentInteractionService.ConfirmSaveChanges
            ' Yes means save and No means discard; Cancel, or closing the box, falls to Case Else
            ' and cancels.
            Select Case MessageBox.Show($"Save changes to {documentName} before continuing?", "Unsaved changes", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                Case MessageBoxResult.Yes : Return SaveChangesChoice.Save
                Case MessageBoxResult.No : Return SaveChangesChoice.Discard
                Case Else : Return SaveChangesChoice.Cancel
            End Select
        End Function

        ''' <summary>
        ''' The three notice methods differ only in their title and icon.
        ''' </summary>
        Public Sub ReportError(message As String) Implements IDocumentInteractionService.ReportError
            MessageBox.Show(message, "BradeZo - Project error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub

        Public Sub NotifyRecovery(message As String) Implements IDocumentInteractionService.NotifyRecovery
            MessageBox.Show(message, "BradeZo - Backup recovery", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Sub

        Public Sub NotifyMigration(message As String) Implements IDocumentInteractionService.NotifyMigration
            MessageBox.Show(message, "BradeZo - Project migration", MessageBoxButton.OK, MessageBoxImage.Information)
        End Sub
    End Class
End Namespace

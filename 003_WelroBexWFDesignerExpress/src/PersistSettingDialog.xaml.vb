' Edits the SQL Server connection settings kept in My.Settings. Loading fills the form from the
' settings. The test button builds a connection string from the current fields and only opens and
' closes a connection. The commit button writes the fields back and closes the window. Testing
' saves nothing, and committing does not test first.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input

Public Class PersistSettingDialog
    Private Sub WindowLoaded(ByVal sender As System.Object, _
                             ByVal e As System.Windows.RoutedEventArgs _
                             )
        With My.Settings
            ' When UsePersist is False, the fields keep their initial contents; this dialog never
            ' sets UsePersist.
            If .UsePersist Then
                txtServerName.Text = .PersistInstance
                txtDatabaseName.Text = .PersistCatalog
                ' The account and password are restored only for SQL authentication.
                If .PersistUseWindowsAuth Then
                    rdoAuthWindows.IsChecked = True
                Else
                    rdoAuthSQL.IsChecked = True
                    txtAccount.Text = .PersistAccount
                    ptxtPassword.Password = .PersistPassword
                End If
            End If
        End With

    End Sub

    Private Sub ExecuteTestConnect(ByVal sender As System.Object, _
                                   ByVal e As System.Windows.RoutedEventArgs _
                                   )
        ' The builder quotes each value, so names containing separators stay intact.
        Dim sb As New SqlConnectionStringBuilder
        With sb
            .DataSource = Me.txtServerName.Text.Trim
            .InitialCatalog = Me.txtDatabaseName.Text.Trim
            ' IsChecked is nullable, and Nothing takes the SQL authentication branch.
            If Me.rdoAuthWindows.IsChecked Then
                .IntegratedSecurity = True
            Else
                .IntegratedSecurity = False
                .UserID = Me.txtAccount.Text.Trim
                .Password = ptxtPassword.Password
            End If
        End With

        Dim success As Boolean = False
        Dim message As String = ""
        Try
            ' The Finally block puts the cursor back whether the connection succeeds or throws.
            Me.Cursor = Cursors.Wait
            Using con As New SqlConnection(sb.ToString)
                con.Open()
                con.Close()
            End Using
            ' This is reached only when Open did not throw.
            success = True
        Catch ex As Exception
            ' The message of any exception, from the builder or from Open, is shown to the user.
            message = ex.Message
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

        If success Then
            MessageBox.Show("正常に接続できました。", _
                            My.Application.Info.Title, _
                            MessageBoxButton.OK, _
                            MessageBoxImage.Information)
        Else
            MessageBox.Show(message, _
                            My.Application.Info.Title, _
                            MessageBoxButton.OK, _
                            MessageBoxImage.Exclamation)
        End If
    End Sub


    Private Sub CommitSettings(ByVal sender As System.Object, _
                               ByVal e As System.Windows.RoutedEventArgs _
                               )
        With My.Settings
            .PersistInstance = Me.txtServerName.Text.Trim
            .PersistCatalog = Me.txtDatabaseName.Text.Trim
            .PersistUseWindowsAuth = Me.rdoAuthWindows.IsChecked
            ' This sets the flag again from the same radio button and clears the stored
            ' credentials for Windows authentication.
            If Me.rdoAuthWindows.IsChecked Then
                .PersistUseWindowsAuth = True
                .PersistAccount = ""
                .PersistPassword = ""
            Else
                .PersistUseWindowsAuth = False
                .PersistAccount = Me.txtAccount.Text.Trim
                .PersistPassword = Me.ptxtPassword.Password
            End If
        End With
        ' Without Save, the changes would last only until the application exits.
        My.Settings.Save()
        Me.Close()
    End Sub

End Class

' Shared helpers for opening a URL with the default handler and checking the shape of an email
' address.
Namespace Tools
    Public Class Web

        Public Shared Sub OpenWebsite(ByVal URL As String)
            Try
                ' If the shell cannot start a handler, the address is shown instead so the user
                ' can enter it manually.
                System.Diagnostics.Process.Start(URL, "")
            Catch ex As Exception
                Dim strMessage As String

                strMessage = "Your browser could not be started. Please open it manually and enter this address:" & vbCrLf & vbCrLf
                strMessage = strMessage & URL

                MessageBox.Show(strMessage, "Open Website", MessageBoxButtons.OK, _
                                MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try
        End Sub

        Public Shared Function IsEmail(ByVal Email As String) As Boolean
            Dim RegEx As String = "^([a-zA-Z0-9_\-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([a-zA-Z0-9\-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$"
            Dim regexpr As New System.Text.RegularExpressions.Regex(RegEx)

            If regexpr.IsMatch(Email) Then
                Return True
            Else
                Return False
            End If
        End Function

    End Class
End Namespace

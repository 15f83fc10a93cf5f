' Stand-in for the StedySoft SenseSDK's message box and fonts, and for the handheld's screen
' and soft keyboard (SIP): plain, no more than lets the program run.
Namespace StedySoft.SenseSDK

    Public Enum SenseMessageBoxButtons
        OK
    End Enum

    Public NotInheritable Class SenseAPIs

        Public NotInheritable Class SenseMessageBox
            Public Shared Function Show(ByVal Text As String, ByVal Caption As String, ByVal Buttons As SenseMessageBoxButtons) As DialogResult
                Return MessageBox.Show(Text, Caption, MessageBoxButtons.OK)
            End Function
        End Class

        Public NotInheritable Class SenseFont
            ''' <summary>Each call gives a new Font; the caller disposes it.</summary>
            Public NotInheritable Class Control
                Public Shared ReadOnly Property DefaultFont As Font
                    Get
                        Return New Font(FontFamily.GenericSansSerif, 8)
                    End Get
                End Property

                Public Shared ReadOnly Property LabelFont As Font
                    Get
                        Return New Font(FontFamily.GenericSansSerif, 8, FontStyle.Bold)
                    End Get
                End Property
            End Class
        End Class

    End Class

End Namespace

Namespace StedySoft.SenseSDK.DrawingCE

    ''' <summary>The handheld's screen: the window is laid out for QVGA (240 x 320).</summary>
    Public NotInheritable Class Resolution
        Public Shared ReadOnly Property ScreenIsVGA As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>The handheld's soft keyboard; a desktop has a real one, so there is nothing to enable.</summary>
    Public NotInheritable Class SIP
        Public Shared Sub Enable(ByVal Handle As IntPtr)
        End Sub
    End Class

End Namespace

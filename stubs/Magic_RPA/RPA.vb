' Stand-in for the Magic_RPA automation library, which drives a Windows desktop's keyboard, mouse
' and screen. It holds only the two commands MagicCMD's scripts use here: KEY writes the key code
' to standard output in place of pressing it, and WAIT sleeps.
Namespace Magic_RPA

    Public Class RPA

        Public Shared Function RPAList() As String()
            Return {"KEY", "WAIT"}
        End Function

        Public Sub KEY(ByVal code As Integer)
            Console.WriteLine("KEY " & code)
        End Sub

        Public Sub WAIT(ByVal ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

    End Class

End Namespace

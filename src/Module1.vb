Imports System.Threading

''' <summary>
''' Start of MagicCMD: reads the script file named on the command line and runs it through
''' RPA_Exec.Do_Something on thread t.
''' </summary>
Module Module1

    Public Execution_Script As String                                               ' スクリプト本文
    Public filename As String                                                       ' スクリプトファイル名
    Public SourceName As String = "MagicCMD"                                        ' イベントログのソース名
    Public RPADllPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Magic_RPA.dll")
    Public t As Thread                                                              ' 実行スレッド

    Sub Main(ByVal args() As String)
        filename = args(0)
        Execution_Script = IO.File.ReadAllText(filename)
        t = New Thread(AddressOf RPA_Exec.Do_Something)
        ' Do_Something clears t when it ends, so the thread is started and joined through With.
        With t
            .Start()
            .Join()
        End With
    End Sub

End Module

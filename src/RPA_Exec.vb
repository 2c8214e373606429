' Translates a line-based automation script into Visual Basic source, compiles it in memory with
' the CodeDom VB provider and runs it. Do_Something turns each script line into exactly one
' generated line, using SPChar_Replace to expand inline tags and a stack to know which loop BREAK
' and CONT refer to. The result is placed between a fixed header and footer that declare
' constants, an error-reporting class and RPAModule.Main. Translation and compile errors are
' gathered into one text and written to the Windows event log, and then nothing runs. Otherwise
' RPAModule is instantiated and stored in the shared obj field, Main is invoked by reflection, and
' its Boolean result is logged as a normal or abnormal end.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Magic_RPA

Public Class RPA_Exec

    ''' <summary>
    ''' Holds the RPAModule instance created from the last script that compiled; Do_Something
    ''' overwrites it on each successful compile and never clears it.
    ''' </summary>
    Public Shared obj As Object

    Public ExecFlg As Boolean


    ''' <summary>
    '''     スクリプトの実行メソッド
    ''' </summary>
    ''' <remarks>
    '''     スクリプトの実行を行う
    ''' </remarks>
    Public Shared Sub Do_Something(Optional ByVal Exec_Src As String = "")
        ' Only ThreadAbortException is caught here. Any other exception leaves this method to the
        ' caller, such as Pop on an empty stack after unmatched closers.
        Try
            '==============================================================================================================================================
            ' コンパイラオブジェクトの作成
            '==============================================================================================================================================
            Dim provider As CodeDom.Compiler.CodeDomProvider = New VBCodeProvider
            '==============================================================================================================================================
            ' コンパイル設定
            '==============================================================================================================================================
            ' コンパイルオプションの生成
            Dim cp As New CodeDom.Compiler.CompilerParameters
            ' コンパイル結果オブジェクト定義
            Dim cr As CodeDom.Compiler.CompilerResults
            '==============================================================================================================================================
            ' プログラムを生成オブジェクト
            Dim Execution_SrcString As String
            Dim Execution_Src() As String
            Dim Execution_ErrorMessage As String = ""
            Dim Execution_SrcLine As Integer = 0
            ' The bottom entry, Function, is pushed below and is not popped while openers and
            ' closers balance. BREAK outside any loop therefore yields Exit Function, which leaves
            ' Main returning False, the Boolean default, so the run is logged as abnormal.
            Dim Execution_FunctionStack As New Stack(Of String)                         ' 関数ネスト保持スタック
            ' Numbers the Catch variables so each EXCEPT gets a distinct name, ex1, ex2 and so on,
            ' and nested handlers do not declare the same variable twice.
            Dim Execution_TryCatchCount As Integer = 0                                  ' Try Catch 変換カウンター
            '==============================================================================================================================================
            ' プログラム構造（編集）
            Execution_FunctionStack.Push("Function")

            Execution_TryCatchCount = 0                                                 ' Try Catch 変換カウンター

            ' An empty argument runs Module1.Execution_Script instead. Lines are split only on CR
            ' LF, so a script using bare LF breaks arrives as a single line. A trailing CR LF
            ' yields a final empty entry, which becomes a blank generated line.
            If Exec_Src = "" Then
                Execution_Src = Split(Module1.Execution_Script, Chr(13) & Chr(10))
            Else
                Execution_Src = Split(Exec_Src, Chr(13) & Chr(10))
            End If

            ' The script ends up inside RPAModule.Main, within With obj_RPA and inside a Try whose
            ' Catch is in the footer. The header's line count is measured at run time, so lines
            ' may be added, but it must keep ending with a line break.
            Dim execution_headder As String =
                        "Imports System" & Chr(13) & Chr(10) &
                        "Imports System.Math" & Chr(13) & Chr(10) &
                        "Imports System.Windows.Forms" & Chr(13) & Chr(10) &
                        "Imports Microsoft.VisualBasic" & Chr(13) & Chr(10) &
                        "Imports Microsoft.VisualBasic.Compatibility.VB6" & Chr(13) & Chr(10) &
                        "Imports Magic_RPA" & Chr(13) & Chr(10) &
                        "Imports Magic_RPA.RPA" & Chr(13) & Chr(10) &
                        "Module Global_Const" & Chr(13) & Chr(10) &
                        "Public Const VK_BACKSPACE As Integer = &H8" & Chr(13) & Chr(10) &
                        "Public Const VK_TAB As Integer = &H9" & Chr(13) & Chr(10) &
                        "Public Const VK_NUMLOCKOFF_T5 As Integer = &HC" & Chr(13) & Chr(10) &
                        "Public Const VK_ENTER As Integer = &HD" & Chr(13) & Chr(10) &
                        "Public Const VK_SHIFT As Integer = &H10" & Chr(13) & Chr(10) &
                        "Public Const VK_CTRL As Integer = &H11" & Chr(13) & Chr(10) &
                        "Public Const VK_ALT As Integer = &H12" & Chr(13) & Chr(10) &
                        "Public Const VK_PAUSE As Integer = &H13" & Chr(13) & Chr(10) &
                        "Public Const VK_HENKAN As Integer = &H1C" & Chr(13) & Chr(10) &
                        "Public Const VK_MUHENKAN As Integer = &H1D" & Chr(13) & Chr(10) &
                        "Public Const VK_SPACE As Integer = &H20" & Chr(13) & Chr(10) &
                        "Public Const VK_PAGEUP As Integer = &H21" & Chr(13) & Chr(10) &
                        "Public Const VK_PAGEDOWN As Integer = &H22" & Chr(13) & Chr(10) &
                        "Public Const VK_END As Integer = &H23" & Chr(13) & Chr(10) &
                        "Public Const VK_HOME As Integer = &H24" & Chr(13) & Chr(10) &
                        "Public Const VK_LEFT_ARROW As Integer = &H25" & Chr(13) & Chr(10) &
                        "Public Const VK_UP_ARROW As Integer = &H26" & Chr(13) & Chr(10) &
                        "Public Const VK_RIGHT_ARROW As Integer = &H27" & Chr(13) & Chr(10) &
                        "Public Const VK_DOWN_ARROW As Integer = &H28" & Chr(13) & Chr(10) &
                        "Public Const VK_INSERT As Integer = &H2D" & Chr(13) & Chr(10) &
                        "Public Const VK_DELETE As Integer = &H2E" & Chr(13) & Chr(10) &
                        "Public Const VK_0 As Integer = &H30" & Chr(13) & Chr(10) &
                        "Public Const VK_1 As Integer = &H31" & Chr(13) & Chr(10) &
                        "Public Const VK_2 As Integer = &H32" & Chr(13) & Chr(10) &
                        "Public Const VK_3 As Integer = &H33" & Chr(13) & Chr(10) &
                        "Public Const VK_4 As Integer = &H34" & Chr(13) & Chr(10) &
                        "Public Const VK_5 As Integer = &H35" & Chr(13) & Chr(10) &
                        "Public Const VK_6 As Integer = &H36" & Chr(13) & Chr(10) &
                        "Public Const VK_7 As Integer = &H37" & Chr(13) & Chr(10) &
                        "Public Const VK_8 As Integer = &H38" & Chr(13) & Chr(10) &
                        "Public Const VK_9 As Integer = &H39" & Chr(13) & Chr(10) &
                        "Public Const VK_A As Integer = &H41" & Chr(13) & Chr(10) &
                        "Public Const VK_B As Integer = &H42" & Chr(13) & Chr(10) &
                        "Public Const VK_C As Integer = &H43" & Chr(13) & Chr(10) &
                        "Public Const VK_D As Integer = &H44" & Chr(13) & Chr(10) &
                        "Public Const VK_E As Integer = &H45" & Chr(13) & Chr(10) &
                        "Public Const VK_F As Integer = &H46" & Chr(13) & Chr(10) &
                        "Public Const VK_G As Integer = &H47" & Chr(13) & Chr(10) &
                        "Public Const VK_H As Integer = &H48" & Chr(13) & Chr(10) &
                        "Public Const VK_I As Integer = &H49" & Chr(13) & Chr(10) &
                        "Public Const VK_J As Integer = &H4A" & Chr(13) & Chr(10) &
                        "Public Const VK_K As Integer = &H4B" & Chr(13) & Chr(10) &
                        "Public Const VK_L As Integer = &H4C" & Chr(13) & Chr(10) &
                        "Public Const VK_M As Integer = &H4D" & Chr(13) & Chr(10) &
                        "Public Const VK_N As Integer = &H4E" & Chr(13) & Chr(10) &
                        "Public Const VK_O As Integer = &H4F" & Chr(13) & Chr(10) &
                        "Public Const VK_P As Integer = &H50" & Chr(13) & Chr(10) &
                        "Public Const VK_Q As Integer = &H51" & Chr(13) & Chr(10) &
                        "Public Const VK_R As Integer = &H52" & Chr(13) & Chr(10) &
                        "Public Const VK_S As Integer = &H53" & Chr(13) & Chr(10) &
                        "Public Const VK_T As Integer = &H54" & Chr(13) & Chr(10) &
                        "Public Const VK_U As Integer = &H55" & Chr(13) & Chr(10) &
                        "Public Const VK_V As Integer = &H56" & Chr(13) & Chr(10) &
                        "Public Const VK_W As Integer = &H57" & Chr(13) & Chr(10) &
                        "Public Const VK_X As Integer = &H58" & Chr(13) & Chr(10) &
                        "Public Const VK_Y As Integer = &H59" & Chr(13) & Chr(10) &
                        "Public Const VK_Z As Integer = &H5A" & Chr(13) & Chr(10) &
                        "Public Const VK_WINDOWS As Integer = &H5B" & Chr(13) & Chr(10) &
                        "Public Const VK_APPS As Integer = &H5D" & Chr(13) & Chr(10) &
                        "Public Const VK_T_0 As Integer = &H60" & Chr(13) & Chr(10) &
                        "Public Const VK_T_1 As Integer = &H61" & Chr(13) & Chr(10) &
                        "Public Const VK_T_2 As Integer = &H62" & Chr(13) & Chr(10) &
                        "Public Const VK_T_3 As Integer = &H63" & Chr(13) & Chr(10) &
                        "Public Const VK_T_4 As Integer = &H64" & Chr(13) & Chr(10) &
                        "Public Const VK_T_5 As Integer = &H65" & Chr(13) & Chr(10) &
                        "Public Const VK_T_6 As Integer = &H66" & Chr(13) & Chr(10) &
                        "Public Const VK_T_7 As Integer = &H67" & Chr(13) & Chr(10) &
                        "Public Const VK_T_8 As Integer = &H68" & Chr(13) & Chr(10) &
                        "Public Const VK_T_9 As Integer = &H69" & Chr(13) & Chr(10) &
                        "Public Const VK_T_ASTERISK As Integer = &H6A" & Chr(13) & Chr(10) &
                        "Public Const VK_T_PLUS As Integer = &H6B" & Chr(13) & Chr(10) &
                        "Public Const VK_T_MINUS As Integer = &H6D" & Chr(13) & Chr(10) &
                        "Public Const VK_T_DOT As Integer = &H6E" & Chr(13) & Chr(10) &
                        "Public Const VK_T_SLASH As Integer = &H6F" & Chr(13) & Chr(10) &
                        "Public Const VK_F1 As Integer = &H70" & Chr(13) & Chr(10) &
                        "Public Const VK_F2 As Integer = &H71" & Chr(13) & Chr(10) &
                        "Public Const VK_F3 As Integer = &H72" & Chr(13) & Chr(10) &
                        "Public Const VK_F4 As Integer = &H73" & Chr(13) & Chr(10) &
                        "Public Const VK_F5 As Integer = &H74" & Chr(13) & Chr(10) &
                        "Public Const VK_F6 As Integer = &H75" & Chr(13) & Chr(10) &
                        "Public Const VK_F7 As Integer = &H76" & Chr(13) & Chr(10) &
                        "Public Const VK_F8 As Integer = &H77" & Chr(13) & Chr(10) &
                        "Public Const VK_F9 As Integer = &H78" & Chr(13) & Chr(10) &
                        "Public Const VK_F10 As Integer = &H79" & Chr(13) & Chr(10) &
                        "Public Const VK_F11 As Integer = &H7A" & Chr(13) & Chr(10) &
                        "Public Const VK_F12 As Integer = &H7B" & Chr(13) & Chr(10) &
                        "Public Const VK_NUMLOCK As Integer = &H90" & Chr(13) & Chr(10) &
                        "Public Const VK_SCROLLLOCK As Integer = &H91" & Chr(13) & Chr(10) &
                        "Public Const VK_COLON As Integer = &HBA" & Chr(13) & Chr(10) &
                        "Public Const VK_SEMICOLON As Integer = &HBB" & Chr(13) & Chr(10) &
                        "Public Const VK_COMMA As Integer = &HBC" & Chr(13) & Chr(10) &
                        "Public Const VK_MINUS As Integer = &HBD" & Chr(13) & Chr(10) &
                        "Public Const VK_DOT As Integer = &HBE" & Chr(13) & Chr(10) &
                        "Public Const VK_SLASH As Integer = &HBF" & Chr(13) & Chr(10) &
                        "Public Const VK_ATMARK As Integer = &HC0" & Chr(13) & Chr(10) &
                        "Public Const VK_BRACKETS_START As Integer = &HDB" & Chr(13) & Chr(10) &
                        "Public Const VK_BACKSLASH As Integer = &HDC" & Chr(13) & Chr(10) &
                        "Public Const VK_BRACKETS_END As Integer = &HDD" & Chr(13) & Chr(10) &
                        "Public Const VK_CARET As Integer = &HDE" & Chr(13) & Chr(10) &
                        "Public Const VK_UNDERBAR As Integer = &HE2" & Chr(13) & Chr(10) &
                        "Public Const VK_CAPSLOCK As Integer = &HF0" & Chr(13) & Chr(10) &
                        "Public Const VK_KATAKANA As Integer = &HF2" & Chr(13) & Chr(10) &
                        "Public Const VK_ESC As Integer = &HF3" & Chr(13) & Chr(10) &
                        "Public Const VK_HANKAKU As Integer = &HF4" & Chr(13) & Chr(10) &
                        "Public Const IMG_MSK_1 As Integer = &H01" & Chr(13) & Chr(10) &
                        "Public Const IMG_MSK_2 As Integer = &H03" & Chr(13) & Chr(10) &
                        "Public Const IMG_MSK_3 As Integer = &H07" & Chr(13) & Chr(10) &
                        "Public Const IMG_MSK_4 As Integer = &H0F" & Chr(13) & Chr(10) &
                        "Public Const IMG_MSK_5 As Integer = &H1F" & Chr(13) & Chr(10) &
                        "Public Const IMG_MSK_6 As Integer = &H3F" & Chr(13) & Chr(10) &
                        "Public Const IMG_MSK_7 As Integer = &H7F" & Chr(13) & Chr(10) &
                        "Public Const IMG_MSK_8 As Integer = &HFF" & Chr(13) & Chr(10) &
                        "End Module" & Chr(13) & Chr(10) &
                        "Public Class RPAErrCheck" & Chr(13) & Chr(10) &
                        "Public  Event ToError(ByVal sender As Object, ByVal e As EventArgs)" & Chr(13) & Chr(10) &
                        "Public RPA_Error As String = """"" & Chr(13) & Chr(10) &
                        "Public Property ErrorString() As String" & Chr(13) & Chr(10) &
                        "Get" & Chr(13) & Chr(10) &
                        "Return RPA_Error" & Chr(13) & Chr(10) &
                        "End Get" & Chr(13) & Chr(10) &
                        "Set(ByVal value As String)" & Chr(13) & Chr(10) &
                        "RPA_Error = value" & Chr(13) & Chr(10) &
                        "RaiseEvent ToError(Me, New EventArgs)" & Chr(13) & Chr(10) &
                        "End Set" & Chr(13) & Chr(10) &
                        "End Property" & Chr(13) & Chr(10) &
                        "End Class" & Chr(13) & Chr(10) &
                        "Public Class RPAModule" & Chr(13) & Chr(10) &
                        "Dim WithEvents RPA_Error_Check As New RPAErrCheck" & Chr(13) & Chr(10) &
                        "Public Function Main() As Boolean" & Chr(13) & Chr(10) &
                        "Try" & Chr(13) & Chr(10) &
                        "Dim obj_RPA As Object = New RPA()" & Chr(13) & Chr(10) &
                        "With obj_RPA" & Chr(13) & Chr(10)

            ' The leading line break keeps Return True on its own line. A runtime error in the
            ' script is caught by the footer's Catch and Main returns False. Module1.filename is
            ' inserted into a generated string literal that becomes the MsgBox title.
            Dim execution_footer As String =
                        Chr(13) & Chr(10) &
                        "Return True" & Chr(13) & Chr(10) &
                        "End With" & Chr(13) & Chr(10) &
                        "obj_RPA = Nothing" & Chr(13) & Chr(10) &
                        "Catch" & Chr(13) & Chr(10) &
                        "Return False" & Chr(13) & Chr(10) &
                        "End Try" & Chr(13) & Chr(10) &
                        "End Function" & Chr(13) & Chr(10) &
                        "Private Sub RPA_Error(ByVal sender As Object, ByVal e As System.EventArgs) Handles RPA_Error_Check.ToError" & Chr(13) & Chr(10) &
                        "MSGBOX(""強制終了！  ToString  "" & RPA_Error_Check.ErrorString.ToString, vbCritical, """ & Module1.filename & """)" & Chr(13) & Chr(10) &
                        "Application.Exit()" & Chr(13) & Chr(10) &
                        "End Sub" & Chr(13) & Chr(10) &
                        "End Class"

            '==============================================================================================================================================
            ' コード定義
            Execution_SrcString = ""

            ' Matches the shortest prefix that ends at a word boundary, which is the line's first
            ' word: "LET a = 1" yields "LET" and "REPEAT" yields the whole text. A line such as "a
            ' = 1" yields "a", so a plain assignment without LET falls to Case Else.
            Dim Keyword As Regex = New Regex("^.+?\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            '==============================================================================================================================================
            For Each Execution_str As String In Execution_Src
                ' One-based counter kept in step with the generated code. Every branch below
                ' appends exactly one line break, and SPChar_Replace emits vbCrLf as a name, not a
                ' real break. Script line n therefore lands on generated line n after the header,
                ' which the compiler-error mapping depends on.
                Execution_SrcLine = Execution_SrcLine + 1
                ' Blank lines stay as empty lines so the numbering does not shift.
                If Trim(Execution_str).Length = 0 Then
                    Execution_SrcString += Chr(13) & Chr(10)
                ElseIf Trim(Execution_str).Substring(0, 1) = "." Then
                    ' A line starting with a dot passes through as a member call on obj_RPA,
                    ' because the generated code sits inside With obj_RPA.
                    Execution_SrcString += SPChar_Replace(Trim(Execution_str)) & Chr(13) & Chr(10)
                Else
                    ' The first word is upper-cased, so script keywords match in any letter case.
                    Select Case UCase(Keyword.Match(Trim(Execution_str)).Value)
                        Case "DIM"          ' 変数宣言
                            Execution_SrcString += SPChar_Replace(Trim(Execution_str)) & Chr(13) & Chr(10)

                        Case "PUBLIC"       ' 宣言
                            ' Public is not allowed inside Main, so it becomes Dim. Substring(6)
                            ' keeps the space after the keyword, so PUBLIC x As Integer becomes
                            ' Dim x As Integer.
                            Execution_SrcString += "Dim" & SPChar_Replace(Trim(Execution_str).Substring(6)) & Chr(13) & Chr(10)

                        Case "LET"          ' 変数定義
                            ' Substring(4) drops LET and the space after it: LET a = a + 1 becomes
                            ' a = a + 1.
                            Execution_SrcString += SPChar_Replace(Trim(Execution_str).Substring(4)) & Chr(13) & Chr(10)

                        Case "REM"          ' コメント
                            ' The comment text is dropped. A lone apostrophe keeps the line so the
                            ' numbering stays aligned.
                            Execution_SrcString += "' " & Chr(13) & Chr(10)

                        Case "CONST"        ' 定数宣言
                            Execution_SrcString += SPChar_Replace(Trim(Execution_str)) & Chr(13) & Chr(10)

                        Case "TRY"          ' TRY
                            Execution_SrcString += "Try" & Chr(13) & Chr(10)

                        Case "EXCEPT"       ' EXCEPT
                            Execution_TryCatchCount = Execution_TryCatchCount + 1
                            ' For the third EXCEPT in a script this emits Catch ex3 As
                            ' System.Exception, whichever Try it belongs to.
                            Execution_SrcString += "Catch ex" & Execution_TryCatchCount & " As System.Exception" & Chr(13) & Chr(10)

                        Case "ENDTRY"       ' ENDTRY
                            Execution_SrcString += "End Try " & Chr(13) & Chr(10)

                        '==============================================================================================================================================
                        Case "IF"           ' IF
                            ' Script IF lines leave out Then. Appending it at the end of the line
                            ' opens a multi-line If block, which FI closes.
                            Execution_SrcString += SPChar_Replace(Trim(Execution_str)) & " Then " & Chr(13) & Chr(10)

                        Case "ELSE"         ' ELSE
                            Execution_SrcString += "Else" & Chr(13) & Chr(10)

                        Case "FI"           ' FI
                            Execution_SrcString += "End If " & Chr(13) & Chr(10)


                        Case "FOR"          ' For
                            Execution_SrcString += SPChar_Replace(Trim(Execution_str)) & Chr(13) & Chr(10)
                            ' Pushes the loop kind that Exit and Continue accept. NEXT, WEND and
                            ' UNTIL pop it, so with balanced blocks BREAK and CONT refer to the
                            ' innermost open loop.
                            Execution_FunctionStack.Push("FOR")

                        Case "NEXT"         ' Next
                            Execution_SrcString += SPChar_Replace(Trim(Execution_str)) & Chr(13) & Chr(10)
                            ' Pops whatever kind is on top. With more closers than openers the
                            ' first extra one removes the Function entry, and the next Pop throws
                            ' InvalidOperationException.
                            Execution_FunctionStack.Pop()

                        Case "WHILE"        ' While
                            Execution_SrcString += SPChar_Replace(Trim(Execution_str)) & Chr(13) & Chr(10)
                            Execution_FunctionStack.Push("WHILE")

                        Case "WEND"         ' WEND
                            Execution_SrcString += "End While" & Chr(13) & Chr(10)
                            Execution_FunctionStack.Pop()

                        Case "REPEAT"        ' REPEAT
                            Execution_SrcString += "Do" & Chr(13) & Chr(10)
                            ' REPEAT ... UNTIL becomes Do ... Loop Until, so the body runs at
                            ' least once before the condition is tested.
                            Execution_FunctionStack.Push("DO")

                        Case "UNTIL"        ' UNTIL
                            ' Substring(6) removes UNTIL and one space: UNTIL n > 3 becomes Loop
                            ' Until n > 3.
                            Execution_SrcString += "Loop Until " & SPChar_Replace(Trim(Execution_str).Substring(6)) & Chr(13) & Chr(10)
                            Execution_FunctionStack.Pop()

                        Case "BREAK"        ' 抜ける
                            ' Peek reads the innermost loop kind without removing it. Inside a
                            ' REPEAT block this emits Exit DO, which the compiler accepts because
                            ' VB keywords ignore case.
                            Execution_SrcString += "Exit " & Execution_FunctionStack.Peek & Chr(13) & Chr(10)

                        Case "CONT"        ' 継続
                            Execution_SrcString += "Continue " & Execution_FunctionStack.Peek & Chr(13) & Chr(10)

                        Case "QUIT"        ' 終了
                            ' Substring(5) removes QUIT and one space, and the rest becomes Main's
                            ' Boolean result. QUIT True ends the script at once as a success, and
                            ' QUIT False is logged as an abnormal end.
                            Execution_SrcString += "Return " & SPChar_Replace(Trim(Execution_str).Substring(5)) & Chr(13) & Chr(10)

                            '==============================================================================================================================================
                            '==============================================================================================================================================
                        Case "MES"
                            ' Substring(4) strips MES and one space, and the rest becomes the
                            ' MsgBox argument list: MES "Done", vbInformation becomes
                            ' MSGBOX("Done", vbInformation).
                            Execution_SrcString += "MSGBOX(" & SPChar_Replace(Trim(Execution_str).Substring(4)) & ")" & Chr(13) & Chr(10)

                        Case "ERROR"
                            ' The text is wrapped in quotes and so becomes a string literal, with
                            ' its own quotes doubled. Assigning ErrorString raises ToError, whose
                            ' handler in the footer shows the message and calls Application.Exit.
                            Execution_SrcString += "RPA_Error_Check.ErrorString = """ & Replace(SPChar_Replace(Trim(Execution_str).Substring(6)), """", """""") & """" & Chr(13) & Chr(10)

                        Case Else
                            ' Names found in RPA.RPAList() become member calls on obj_RPA inside
                            ' the generated With block by getting a leading dot. Array.IndexOf
                            ' compares exactly, so only list entries spelled in upper case can
                            ' match the upper-cased keyword. Unknown commands append an empty line,
                            ' so numbering stays aligned, and add an error entry.
                            If Array.IndexOf(RPA.RPAList(), UCase(Keyword.Match(Trim(Execution_str)).Value)) <> -1 Then
                                Execution_SrcString += "." & SPChar_Replace(Trim(Execution_str)) & Chr(13) & Chr(10)

                            Else
                                '==============================================================================================================================================
                                Execution_SrcString += Chr(13) & Chr(10)
                                ' The unknown command is recorded with its script line and the
                                ' fixed code RPASYSTEM99. Processing continues, so every such line
                                ' and any compile errors end up in one report.
                                Execution_ErrorMessage = Execution_ErrorMessage _
                                            & "エラー発生行：" & Execution_SrcLine & Environment.NewLine _
                                            & "エラーコード：" & "RPASYSTEM99" & Environment.NewLine _
                                            & "エラー内容　：" & "指定された命令は存在しません。" & Environment.NewLine & Environment.NewLine
                            End If

                    End Select
                End If
            Next

            '==============================================================================================================================================
            ' コンパイルオプションの設定
            cp.GenerateInMemory = True
            ' 参照アセンブリの設定
            cp.ReferencedAssemblies.Add("System.dll")
            cp.ReferencedAssemblies.Add("System.Windows.Forms.dll")
            cp.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")
            cp.ReferencedAssemblies.Add("Microsoft.VisualBasic.Compatibility.dll")
            ' RPADllPath is passed to the compiler as a reference, so the header's Imports
            ' Magic_RPA and the New RPA() call in Main can be resolved.
            cp.ReferencedAssemblies.Add(RPADllPath)
            ' コンパイル実行
            cr = provider.CompileAssemblyFromSource(cp, (execution_headder & Execution_SrcString & execution_footer))
            ' Compilation still runs when translation has found unknown commands, so their errors
            ' and the compiler's errors appear together.
            If (cr.Errors.Count > 0) Then
                Dim ce As CodeDom.Compiler.CompilerError
                Dim ErrorLine As Integer = 0
                For Each ce In cr.Errors
                    ' Warnings neither stop the script nor are logged.
                    If ce.IsWarning Then Continue For
                    ErrorLine = ce.Line - CountChar(execution_headder, Chr(13))
                    ' Script lines are numbered 1 to UBound + 1. Errors in header or footer code
                    ' fall outside that range and are logged without a script line.
                    If ErrorLine <= UBound(Execution_Src) + 1 And ErrorLine >= 1 Then
                        Execution_ErrorMessage = Execution_ErrorMessage _
                            & "エラー発生行：" & ErrorLine & Environment.NewLine _
                            & "エラーコード：" & ce.ErrorNumber & Environment.NewLine _
                            & "エラー内容　：" & ce.ErrorText & Environment.NewLine & Environment.NewLine
                    Else
                        Execution_ErrorMessage = Execution_ErrorMessage _
                            & "エラー発生行：" & "Nothing (System Error!)" & Environment.NewLine _
                             & "エラーコード：" & ce.ErrorNumber & Environment.NewLine _
                             & "エラー内容　：" & ce.ErrorText & Environment.NewLine & Environment.NewLine
                    End If
                Next
            End If


            ' Any translation or compile error stops the run here, and nothing is instantiated.
            ' The entry uses event ID 1 and category 1 and also carries the same text as UTF-16
            ' raw data. If t is set, it is aborted and cleared first.
            If Execution_ErrorMessage <> "" Then
                ' CreateEventSource with an empty log name registers the source under the
                ' Application log.
                If Not EventLog.SourceExists(SourceName) Then
                    EventLog.CreateEventSource(SourceName, "")
                End If
                EventLog.WriteEntry(SourceName, "解析エラーが発生しました。" & vbCrLf & vbCrLf & Execution_ErrorMessage, EventLogEntryType.Error, 1, 1,
                                    System.Text.Encoding.Unicode.GetBytes(Execution_ErrorMessage))
                If Not IsNothing(t) Then
                    t.Abort()
                    t = Nothing
                End If

                ' Leaving here leaves obj with whatever instance an earlier successful run stored.
                Exit Sub
            End If

            ' The generated source declares no namespace, so the unqualified class name resolves.
            ' Main returns False after a runtime error or QUIT False, and the entry below is then
            ' an error.
            obj = cr.CompiledAssembly.CreateInstance("RPAModule")
            ' GetMethod finds the public Main of the generated RPAModule. Invoke passes no
            ' arguments, and its Object result is converted to Boolean.
            Dim Execution_Result As Boolean = obj.GetType.GetMethod("Main").Invoke(obj, Nothing)

            If Not EventLog.SourceExists(SourceName) Then
                EventLog.CreateEventSource(SourceName, "")
            End If
            ' Both outcome entries use event ID 0 and category 0 and include filename, unlike the
            ' analysis-error entry.
            If Execution_Result Then
                EventLog.WriteEntry(SourceName, "MagicCMD 処理が正常終了しました。" & vbCrLf & filename, EventLogEntryType.Information, 0, 0)
            Else
                EventLog.WriteEntry(SourceName, "MagicCMD 処理が異常終了しました。" & vbCrLf & filename, EventLogEntryType.Error, 0, 0)
            End If
            If Not IsNothing(t) Then
                t = Nothing
            End If


        Catch ex As System.Threading.ThreadAbortException
            ' This Catch only clears t. On the .NET Framework the runtime raises the abort again
            ' at the end of the Catch unless it is reset, so the thread still ends.
            If Not IsNothing(t) Then
                t = Nothing
            End If
            Exit Sub
        End Try

    End Sub

    '==============================================================================================================================================
    ' 特定文字の数をカウントする（CountChar(文字列, 対象文字)）
    Public Shared Function CountChar(ByVal s As String, ByVal c As Char) As Integer
        ' A Char's string form has length 1, so the division leaves the removed length unchanged
        ' and the result is the number of occurrences. For "a" CR LF "b" CR LF with c = CR, this
        ' is 6 - 4 = 2.
        Return Int(s.Length - s.Replace(c.ToString, "").Length / c.ToString.Length)
    End Function

    Public Function object_Clear(ByRef obj As Object) As Object
        Return (obj = Nothing)
    End Function
    '==============================================================================================================================================

    Public Shared Function SPChar_Replace(ByVal Str As String) As String
        ' Expands the inline tags <#DBL>, <#TAB> and <#CRLF>, in any letter case, into Chr(34),
        ' vbTab and vbCrLf padded with spaces. Double-quoted literals are copied unchanged, so a
        ' tag inside quotes stays text. The pieces are gathered in a queue and joined at the end.
        ' Example: "A" & <#tab> becomes "A" &  vbTab .
        SPChar_Replace = ""

        Dim q As New Queue(Of String)
        Dim i As Integer

        i = 0
        ' i is the 1-based position used by Mid and is increased at the top of each pass. A branch
        ' that consumes extra characters therefore moves i only to the last of them.
        While i < Str.Length
            i = i + 1
            Select Case Mid(Str, i, 1)
                '==============================================================================================================================================
                Case """"
                    ' InStr on the rest of the string returns the offset k of the closing quote.
                    ' The k - 1 characters in between are copied as one piece, and i moves to the
                    ' closing quote. A doubled quote inside a literal closes one piece and opens
                    ' the next, so "a""b" comes out unchanged.
                    If InStr(Mid(Str, i + 1), """") > 0 Then
                        q.Enqueue(Chr(34))
                        q.Enqueue(Mid(Str, i + 1, InStr(Mid(Str, i + 1), """") - 1))
                        q.Enqueue(Chr(34))
                        i = i + InStr(Mid(Str, i + 1), """")
                    End If
                '==============================================================================================================================================
                Case "<"
                    ' Mid past the end returns a shorter string, so a trailing < with too few
                    ' characters after it falls to the Else branch. A matched tag moves i past the
                    ' rest of the tag: 5 characters for #DBL> and #TAB>, 6 for #CRLF>.
                    If UCase(Mid(Str, i + 1, 5)) = "#DBL>" Then
                        q.Enqueue(" Chr(34) ")
                        i = i + 5
                    ElseIf UCase(Mid(Str, i + 1, 5)) = "#TAB>" Then
                        q.Enqueue(" vbTab ")
                        i = i + 5
                    ElseIf UCase(Mid(Str, i + 1, 6)) = "#CRLF>" Then
                        q.Enqueue(" vbCrLf ")
                        i = i + 6
                    Else
                        q.Enqueue(Mid(Str, i, 1))
                    End If
                '==============================================================================================================================================
                Case Else
                    q.Enqueue(Mid(Str, i, 1))
            End Select
        End While
        Do While q.Count > 0
            SPChar_Replace = SPChar_Replace & q.Dequeue
        Loop
    End Function

End Class

' Runs a browser script through a script interpreter, handing each command-line argument to it as
' a url parameter. It reads both install directories from machine-wide registry keys before
' checking either value, then confirms the interpreter executable exists. Any failed check shows a
' coded message through PopMessage and ends Main without launching anything.
Imports Microsoft.Win32
Module JZBrowserRun

    Sub Main(args As String())
        Dim rkey As RegistryKey
        Dim sMortScriptInstDir As String
        Dim sJZSmartMortInstDir As String
        ' A missing key stops with M1 before the second key is opened.
        rkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Apps\Mort's MortScript")
        If rkey Is Nothing Then
            PopMessage("M1 - Can't find MortScript location in the registry")
            Return
        End If
        Try
            ' Finally closes the key even if GetValue throws; a missing value gives Nothing, which
            ' is caught later as M2.
            sMortScriptInstDir = CStr(rkey.GetValue("InstallDir"))
        Finally
            rkey.Close()
        End Try
        ' Reads the script package's directory the same way; a missing key stops with J1.
        rkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\DORVORIX")
        If rkey Is Nothing Then
            PopMessage("J1 - Can't find DORVORIX SmarMort location in the registry. Run ""DORVORIX SmartMort Settings.mscr"" from the DORVORIX folder.")
            Return
        End If
        Try
            sJZSmartMortInstDir = CStr(rkey.GetValue("InstallDir"))
        Finally
            rkey.Close()
        End Try
        If sMortScriptInstDir Is Nothing Then
            PopMessage("M2 - Can't find MortScript location in the registry")
            Return
        End If
        ' The path is built by appending "\MortScript.exe" to the directory as stored.
        If Not System.IO.File.Exists(sMortScriptInstDir & "\MortScript.exe") Then
            PopMessage("M3 - Can't find MortScript.exe under: " & sMortScriptInstDir)
            Return
        End If
        ' An empty or missing SmartMort InstallDir launches nothing and shows J2.
        If Len(sJZSmartMortInstDir) > 0 Then
            Dim P As New Process
            Dim sUrl As String
            If Not args Is Nothing And args.Length > 0 Then
                ' Each URL gets its own MortScript start.
                For Each sUrl In args
                    ' One Process object is reused, and each Start launches a separate process
                    ' with the current StartInfo.
                    P.StartInfo.FileName = sMortScriptInstDir & "\MortScript.exe"
                    ' Quotes inside a URL become %22, so an argument a"b is passed as url="a%22b"
                    ' and cannot end the quoted value early; the script path is quoted because its
                    ' file name contains spaces.
                    P.StartInfo.Arguments = """" & sJZSmartMortInstDir & "\DORVORIX SmartMort Browser.mscr"" url=""" & sUrl.Replace("""", "%22") & """"
                    Try
                        P.Start()
                    Catch ex As Exception
                        PopMessage("M4 - Can't find MortScript.exe under: " & sMortScriptInstDir)
                    End Try
                Next sUrl
            Else
                P.StartInfo.FileName = sMortScriptInstDir & "\MortScript.exe"
                ' With no arguments, the script starts with no url parameter.
                P.StartInfo.Arguments = """" & sJZSmartMortInstDir & "\DORVORIX SmartMort Browser.mscr"""
                Try
                    P.Start()
                Catch ex As Exception
                    PopMessage("M5 - Can't find MortScript.exe under: " & sMortScriptInstDir)
                End Try
            End If
        Else
            PopMessage("J2 - Can't find DORVORIX SmartMort location in the registry. Run ""DORVORIX SmartMort Settings.mscr"" from the DORVORIX folder.")
        End If
    End Sub

    ''' <summary>
    ''' ErrCode must be non-empty, since Substring(0, 1) throws on an empty string; UCase makes the
    ''' prefix match case-insensitive.
    ''' </summary>
    Sub PopMessage(ErrCode As String)
        ' The first letter of the code picks the message. M names the MortScript and SmartMort
        ' downloads, J names only SmartMort's, and any other prefix shows nothing.
        If UCase(ErrCode.Substring(0, 1)) = "M" Then
            MsgBox("Error " & ErrCode & " : Download and install MortScript for free from" & vbNewLine & "http://www.sto-helit.de/index.php?module=download&entry=ms_program&action=list" & vbNewLine & vbNewLine & "You can download DORVORIX SmartMort from" & vbNewLine & "http://downloads.example/smartmort", MsgBoxStyle.OkOnly, "JZBrowserRun")
        ElseIf UCase(ErrCode.Substring(0, 1)) = "J" Then
            MsgBox("Error " & ErrCode & " : You can download DORVORIX SmartMort from" & vbNewLine & "http://downloads.example/smartmort", MsgBoxStyle.OkOnly, "JZBrowserRun")
        End If
    End Sub

End Module

' Each test sets the registry, calls Main, and reads its boxes and the MortScript stand-in's lines.
Public Class JobTests
    Const MortKey = "SOFTWARE\Apps\Mort's MortScript", SmartKey = "SOFTWARE\DORVORIX"
    Const Script = "[/s\DORVORIX SmartMort Browser.mscr]", NoKey = "(no key)"
    ''' <summary>
    ''' Resolved four directories up from the test binary's base directory; tests that expect a
    ''' successful start register it as MortScript's InstallDir.
    ''' </summary>
    ReadOnly Stub As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/MortScript"))
    ReadOnly Log As String = Path.GetTempFileName()

    Sub New()
        ' Started reads the lines logged to this file, and each test instance gets its own
        ' temporary file.
        Environment.SetEnvironmentVariable("MORTSCRIPT_LOG", Log)
    End Sub

    ' Clears both keys, then writes each but a NoKey one, with its InstallDir unless that is Nothing.
    Sub SetDirs(mortDir As String, smartDir As String)
        ' Passing False means a missing SOFTWARE tree raises no error, and nothing left by an
        ' earlier call survives.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE", False)
        Dim keys = {MortKey, SmartKey}, dirs = {mortDir, smartDir}
        For i = 0 To 1
            ' NoKey leaves the key absent, Nothing creates it without InstallDir, and "" writes an
            ' empty InstallDir, so each case can give a different error code.
            If dirs(i) = NoKey Then Continue For
            Dim k = Registry.LocalMachine.CreateSubKey(keys(i))
            If dirs(i) IsNot Nothing Then k.SetValue("InstallDir", dirs(i))
            k.Close()
        Next
    End Sub

    ' Runs Main, closing each box it shows, and returns their "title: text".
    Function Run(ParamArray args As String()) As List(Of String)
        Dim boxes As New List(Of String), t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
            ' ToList copies the forms first, because closing one removes it from OpenForms while
            ' the loop is still running.
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                boxes.Add(f.Text & ": " & f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                f.Close()
            Next
        End Sub
        t.Start()
        ' The timer fires on this thread, so the boxes are collected only while Main is pumping
        ' messages for a shown box.
        Global.JZBrowserRun.JZBrowserRun.Main(args)
        t.Stop()
        Return boxes
    End Function

    ' Waits up to ten seconds for the stand-in's lines of count starts, one second when none are due.
    Function Started(count As Integer) As String()
        Dim lines As String() = {}
        For i = 1 To 40
            Threading.Thread.Sleep(250)
            lines = File.ReadAllLines(Log)
            ' With count 2 the loop stops once two lines exist. With count 0 it stops after four
            ' polls, or at the first line, so any unexpected start is still returned.
            If lines.Length >= Math.Max(count, 1) OrElse count = 0 AndAlso i = 4 Then Exit For
        Next
        ' Sorting makes the comparison independent of the order the processes wrote in.
        Array.Sort(lines)
        Return lines
    End Function

    Sub AssertBox(boxes As List(Of String), code As String, namesMortScript As Boolean)
        Dim box = Assert.Single(boxes)
        Assert.StartsWith("JZBrowserRun: Error " & code & " ", box)
        ' Only the M errors carry the MortScript address; the J errors don't.
        Assert.Equal(namesMortScript, box.Contains("http://www.sto-helit.de/"))
        Assert.Contains("http://downloads.example/smartmort", box)
    End Sub

    <Fact> Sub OpensTheBrowser()
        SetDirs(Stub, "/s")
        Assert.Empty(Run())
        Assert.Equal({Script}, Started(1))
    End Sub

    <Fact> Sub OpensEachUrl()
        SetDirs(Stub, "/s")
        Assert.Empty(Run("http://a/", "http://b/?q=""x"" y"))
        ' The quotes reach the script as %22, but the space is passed through unchanged.
        Assert.Equal({Script & "[url=http://a/]", Script & "[url=http://b/?q=%22x%22 y]"}, Started(2))
    End Sub

    <Fact> Sub SaysMortScriptIsMissingOrBroken()
        Dim empty = Directory.CreateDirectory(Path.GetTempFileName() & ".d").FullName
        SetDirs(NoKey, "/s")
        AssertBox(Run(), "M1", True)
        SetDirs(Nothing, "/s")
        AssertBox(Run(), "M2", True)
        SetDirs(empty, "/s")
        AssertBox(Run(), "M3", True)
        ' Once the file exists but cannot run, a call with a URL gives M4 and a call without one
        ' gives M5.
        File.WriteAllText(Path.Combine(empty, "MortScript.exe"), "#!/bin/sh" & vbLf)
        AssertBox(Run("http://a/"), "M4", True)
        AssertBox(Run(), "M5", True)
        Assert.Empty(Started(0))
    End Sub

    <Fact> Sub SaysSmartMortIsNotSetUp()
        SetDirs(Stub, NoKey)
        AssertBox(Run(), "J1", False)
        SetDirs(Stub, "")
        AssertBox(Run("http://a/"), "J2", False)
        Assert.Empty(Started(0))
    End Sub
End Class

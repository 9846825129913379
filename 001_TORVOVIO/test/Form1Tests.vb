' The wizard as its start builds it: Form1 shown (its Load reads AppWizard.ini from the current
' folder) and its Generate button clicked. Both tests change the current folder, so they stay in
' one class, which xunit runs one test at a time.
Public Class Form1Tests
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Private Function OpenWizard() As TORVOVIO.Form1
        Directory.CreateDirectory(folder)
        Directory.SetCurrentDirectory(folder)
        File.WriteAllLines("AppWizard.ini", {"// two groups", "## Nr_List_Boxes 2", "## width 80", "## title Family",
            "BCU1", "// BCU9", "BCU2", "## end listbox", "## width 120", "## title Compiler", "gcc", "sdcc", "## end listbox"})
        Dim form As New TORVOVIO.Form1()
        form.Show()
        Return form
    End Function

    <Fact>
    Public Sub StartBuildsOneTitledListPerGroup()
        Dim form = OpenWizard()
        Dim family = CType(form.Controls("ListBox0"), ListBox)
        Dim compiler = CType(form.Controls("ListBox1"), ListBox)
        Assert.Equal({"BCU1", "BCU2"}, family.Items.Cast(Of String)())
        Assert.Equal({"gcc", "sdcc"}, compiler.Items.Cast(Of String)())
        Assert.Equal("Family", form.Controls("Label0").Text)
        Assert.Equal("Compiler", form.Controls("Label1").Text)
        Assert.Equal({80, 120}, {family.Width, compiler.Width})
        Assert.Equal({240, 330}, {family.Left, compiler.Left})
        Assert.Equal({0, 0}, {family.SelectedIndex, compiler.SelectedIndex})
        form.Close()
    End Sub

    <Fact>
    Public Sub GenerateRunsTheGeneratorWithTheSelections()
        Dim form = OpenWizard()
        CType(form.Controls("ListBox0"), ListBox).SelectedIndex = 1
        ' as stubs/appwizard prepares it: an executable sh script that defines cmd.exe's CALL
        File.WriteAllText("temp.bat", "#!/bin/sh" & vbLf & "call() { ""$@""; }" & vbLf)
        Process.Start("chmod", "+x temp.bat").WaitForExit()
        Dim stubs = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
        Environment.SetEnvironmentVariable("PATH", stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        CType(form.Controls("Button1"), Button).PerformClick()
        Assert.Equal({"BCU2", "gcc"}, File.ReadAllLines(Path.Combine(folder, "appl", "HelloKNX", "options.txt")))
        Assert.False(File.Exists(Path.Combine(folder, "temp.bat")))
    End Sub
End Class

Imports Microsoft.Win32

''' <summary>
''' SetupCond (003) run as the README starts it: it registers TalriBex.exe as the conduit AMFS.
''' </summary>
Public Class SetupCondTests
    ''' <summary>
    ''' The path is relative to HKEY_CURRENT_USER.
    ''' </summary>
    Private Const CONDUITS As String = "Software\PalmDesktop\Conduits"

    <Fact>
    Public Sub RegistersTalriBexOnceUnderAMFS()
        ' Creating the key first means DeleteSubKeyTree has a tree to delete and does not throw,
        ' so the test starts with no conduits.
        Registry.CurrentUser.CreateSubKey(CONDUITS).Close()
        Registry.CurrentUser.DeleteSubKeyTree(CONDUITS)

        ' Running the program twice checks that the second run leaves a single conduit key rather
        ' than adding another.
        Programs.Run("SetupCond.exe")
        Programs.Run("SetupCond.exe")

        Using key = Registry.CurrentUser.OpenSubKey(CONDUITS)
            Assert.Equal("AMFS", Assert.Single(key.GetSubKeyNames()), ignoreCase:=True)
            Using conduit = key.OpenSubKey("AMFS")
                Assert.Equal("TalriBex", conduit.GetValue("DisplayName"))
                Assert.Equal(2, conduit.GetValue("Priority"))
                ' Backslashes are turned into slashes so the stored path compares with BinDir's
                ' form under mono.
                Assert.Equal(Path.Combine(Programs.BinDir, "TalriBex.exe"), CStr(conduit.GetValue("COMClassID")).Replace("\", "/"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WaitsForRegsvr32BeforeRegistering()
        ' This random folder goes ahead of stubs/bin on PATH, so the script written here is the
        ' regsvr32 that runs.
        Dim tools = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim log = Path.Combine(tools, "regsvr32.log")
        Directory.CreateDirectory(tools)
        ' The script sleeps one second and then appends its arguments to the log. Both lines being
        ' present after Run returns means each call finished before SetupCond exited.
        File.WriteAllText(Path.Combine(tools, "regsvr32"), "#!/bin/sh" & vbLf & "sleep 1; echo ""$*"" >> " & log & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(tools, "regsvr32")).WaitForExit()

        Programs.Run("SetupCond.exe", tools)

        ' The DLLs are registered in order, ComDirect then ComStandard, each with -s.
        Assert.Equal({"-s ComDirect.dll", "-s ComStandard.dll"}, File.ReadAllLines(log))
        Directory.Delete(tools, True)
    End Sub
End Class

Imports Microsoft.Win32

''' <summary>
''' SetupCond (003) run as the README starts it: it registers TalriBex.exe as the conduit AMFS.
''' </summary>
Public Class SetupCondTests
    Private Const CONDUITS As String = "Software\PalmDesktop\Conduits"

    <Fact>
    Public Sub RegistersTalriBexOnceUnderAMFS()
        Registry.CurrentUser.CreateSubKey(CONDUITS).Close()
        Registry.CurrentUser.DeleteSubKeyTree(CONDUITS)

        Programs.Run("SetupCond.exe")
        Programs.Run("SetupCond.exe")

        Using key = Registry.CurrentUser.OpenSubKey(CONDUITS)
            Assert.Equal("AMFS", Assert.Single(key.GetSubKeyNames()), ignoreCase:=True)
            Using conduit = key.OpenSubKey("AMFS")
                Assert.Equal("TalriBex", conduit.GetValue("DisplayName"))
                Assert.Equal(2, conduit.GetValue("Priority"))
                Assert.Equal(Path.Combine(Programs.BinDir, "TalriBex.exe"), CStr(conduit.GetValue("COMClassID")).Replace("\", "/"))
            End Using
        End Using
    End Sub
End Class

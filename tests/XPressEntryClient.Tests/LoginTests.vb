' Signs in through the login form against the service that ServiceFixture runs, then checks the
' global client and user that the sign-in leaves behind. It also checks that updates pushed by a
' second client reach this one. The sign-in is done at most once per process, and every test
' shares the global client and logged-in user it sets.
Imports XPressEntryAPIServiceInterface
Imports XPressEntryForms

''' <summary>The login form's sign-in and the service calls and callbacks of the client it makes, against the stand-in.</summary>
Public Class LoginTests
    Implements IClassFixture(Of ServiceFixture)

    Private ReadOnly f As ServiceFixture

    Public Sub New(fixture As ServiceFixture)
        f = fixture
        ' xUnit builds a new instance for each test, so the lock and the Nothing check keep a
        ' later test from replacing the shared client.
        SyncLock GetType(LoginTests)
            ' An empty message means the login succeeded.
            If g_cXPEAPIService Is Nothing Then Assert.Equal("", frmLogin.LoginAsync("alice", "admin-pw").Result)
        End SyncLock
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefusedAndKeepsTheClient()
        Dim api = g_cXPEAPIService
        Assert.Equal("Invalid username or password", frmLogin.LoginAsync("alice", "wrong-pw").Result)
        ' A refused login leaves the earlier client in place as the very same instance.
        Assert.Same(api, g_cXPEAPIService)
    End Sub

    <Fact>
    Public Sub LoginSetsTheUserAndHisPages()
        Assert.Equal("Guard, Alice", LoggedInUser.GetName)
        Dim bAll As Boolean = True
        ' bAll goes in True and comes back False, as the role enables only some of the pages.
        Assert.Equal(New List(Of GUARD_PAGES) From {GUARD_PAGES.OCCUPANCY, GUARD_PAGES.ACTIVITY}, GetEnabledListFromSettings(bAll, LoggedInUser.GetEnabledPages))
        Assert.False(bAll)
    End Sub

    <Fact>
    Public Sub SettingsAndUDFsSavedByAnotherClientReachThisOne()
        Dim sErr As String = ""
        XPE_GetAllDoors(sErr)
        Dim res = Ralvaria.Authentication.cInternalJWTAuth.LoginStandardAsync("localhost", "other", "admin-pw", f.AuthPort).Result
        Using other As New cXPressEntryAPIServiceInterface("localhost", res, "other", False, "localhost", False, f.AuthPort)
            other.XPEUDFsUpdated(New List(Of UDFData) From {New UDFData With {.id = 7, .display_index = 1}})
            ' The update arrives by callback on another thread, so the test polls until the global
            ' list holds id 7.
            WaitFor(Function() g_UDFs IsNot Nothing AndAlso g_UDFs.Any(Function(u) u.id = 7))
            other.XPESettingsUpdated(New cSettingsVariables With {._wiegandFormatData = "live"})
            ' g_Settings isn't public, so its current value is read by reflection.
            Dim fld = GetType(modGuard).GetField("g_Settings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            WaitFor(Function() CType(fld.GetValue(Nothing), cSettingsVariables)?._wiegandFormatData = "live")
            other.CloseChannel()
        End Using
    End Sub
End Class

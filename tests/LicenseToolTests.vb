Imports DalreRio
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LicenseToolTests
    Implements IDisposable

    ''' <summary>
    ''' A family that only these tests use, so its registry record can be deleted freely before and
    ''' after each test.
    ''' </summary>
    Private Const Family As String = "TBLicenseToolTestFamily"
    ''' <summary>
    ''' The record lives under HKEY_USERS for the well-known LocalSystem SID S-1-5-18.
    ''' </summary>
    Private Const RecordPath As String = "S-1-5-18\Software\GalriMex\TB_License\" & Family
    ''' <summary>
    ''' Every tool a test shows is added here, so host.Controls(i) is the tool from the i-th Show
    ''' call.
    ''' </summary>
    Private ReadOnly host As New Form
    Private uncaught As Exception

    Public Sub New()
        ' Each test starts without a record; False keeps the delete from throwing when the key is
        ' absent.
        Registry.Users.DeleteSubKeyTree(RecordPath, False)
        ' Exceptions raised in the control's event handlers during DoEvents land in uncaught, and
        ' Show asserts that it stays Nothing.
        AddHandler Application.ThreadException, AddressOf Unhandled
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Application.ThreadException, AddressOf Unhandled
        host.Dispose()
        Registry.Users.DeleteSubKeyTree(RecordPath, False)
    End Sub

    Private Sub Unhandled(sender As Object, e As Threading.ThreadExceptionEventArgs)
        uncaught = e.Exception
    End Sub

    ''' <summary>
    ''' Takes name and value in pairs; an odd count throws on the last name.
    ''' </summary>
    Private Shared Sub WriteRecord(ParamArray values As String())
        Using record = Registry.Users.CreateSubKey(RecordPath)
            For i = 0 To values.Length - 1 Step 2
                record.SetValue(values(i), values(i + 1))
            Next
        End Using
    End Sub

    Private Function Show(key As String, family As String) As TBLicenseTool
        Dim tool As New TBLicenseTool(key, family)
        host.Controls.Add(tool)
        host.Show()
        ' DoEvents lets the control's load and layout handlers run before the test reads its child
        ' controls.
        Application.DoEvents()
        Assert.Null(uncaught)
        Return tool
    End Function

    Private Function Installed() As TBLicenseTool
        WriteRecord("LicApp", "mctl21", "ProductVersion", "2.1.0")
        Return Show("softDesk", Family)
    End Function

    ' Clicks the button and returns the text of the message box it opens, closing the box.
    Private Shared Function MessageAfterClick(button As Control) As String
        Dim text As String = Nothing
        ' The timer ticks inside the modal loop that PerformClick's message box runs. It relies on
        ' the box being a form whose type is named MessageBoxForm with a private field
        ' msgbox_text. If no box opens, the result is Nothing.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToArray
                                           text = box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            DirectCast(button, Button).PerformClick()
        End Using
        Return text
    End Function

    Private Shared Function Marker(tool As TBLicenseTool, name As String) As Color
        ' The top-left pixel of a label's image shows the marker state: green (0, 160, 0) for
        ' ready and grey (128, 128, 128) for not ready.
        Return DirectCast(DirectCast(tool.Controls(name), Label).Image, Bitmap).GetPixel(0, 0)
    End Function

    <Fact>
    Public Sub OtherKeyOrNoInstalledProductLocksTheControl()
        ' Without ProductVersion the record counts as no installed product.
        WriteRecord("LicApp", "mctl21")
        For Each locked In {Show("wrongKey", Family), Show("softDesk", ""), Show("softDesk", "NoSuchFamilyForTests")}
            ' A locked control holds one child, the label carrying the reason.
            Assert.Equal(1, locked.Controls.Count)
        Next
        Assert.Equal("Component is locked!", host.Controls(0).Controls(0).Text)
        Assert.Equal("Installed product not found!", host.Controls(1).Controls(0).Text)
        Assert.Equal("Installed product not found!", host.Controls(2).Controls(0).Text)
    End Sub

    <Fact>
    Public Sub InstalledProductShowsStoredLicenceAndRequestCode()
        WriteRecord("LicApp", "mctl21", "ProductVersion", "2.1.0", "LicName", "Tester One", "LicId", "12-34-56")
        Dim tool = Show("softDesk", Family)
        Assert.Equal("Tester One", tool.Controls("T_user").Text)
        Assert.Equal("12-34-56", tool.Controls("T_licenseKey").Text)
        Assert.True(tool.Controls("T_code").Text.Length >= 8)
        Assert.StartsWith("Your software runs in demo mode.", tool.Controls("L_licStatus").Text)
    End Sub

    <Fact>
    Public Sub UserNameOfSixCharactersEnablesRequest()
        Dim tool = Installed()
        ' Six characters enable the request and five disable it again.
        tool.Controls("T_user").Text = "abcdef"
        Assert.True(tool.Controls("B_request").Enabled)
        Assert.Equal(Color.FromArgb(0, 160, 0).ToArgb, Marker(tool, "P_lic1").ToArgb)
        tool.Controls("T_user").Text = "abcde"
        Assert.False(tool.Controls("B_request").Enabled)
        Assert.Equal(Color.FromArgb(128, 128, 128).ToArgb, Marker(tool, "P_lic1").ToArgb)
    End Sub

    <Fact>
    Public Sub RequestChecksUserNameThenOpensTheShopForm()
        Dim tool = Installed()
        tool.Controls("T_user").Text = "bad$name"
        ' The $ is refused. A valid name gets past the check but then fails to open the shop form
        ' in the test environment.
        Assert.StartsWith("Invalid characters exists in your specified user name.", MessageAfterClick(tool.Controls("B_request")))
        tool.Controls("T_user").Text = "Good user_1"
        Assert.Equal("Unable to create form.", MessageAfterClick(tool.Controls("B_request")))
    End Sub

    <Fact>
    Public Sub LicenceKeyEnablesActivateByPasting()
        Dim tool = Installed()
        tool.Controls("T_licenseKey").Text = "1-2-3"
        Assert.True(tool.Controls("B_activatePaste").Enabled)
        Assert.Equal(Color.FromArgb(0, 160, 0).ToArgb, Marker(tool, "P_lic3").ToArgb)
        tool.Controls("T_licenseKey").Text = ""
        Assert.False(tool.Controls("B_activatePaste").Enabled)
    End Sub

    <Fact>
    Public Sub ActivateByPastingRefusesWrongOrMissingInput()
        Dim tool = Installed()
        tool.Controls("T_user").Text = "Tester One"
        tool.Controls("T_licenseKey").Text = "1111-2222-3333"
        ' With both fields filled in, a key that does not fit the user is refused. With the user
        ' name emptied, a fill-in prompt appears instead, and the status stays in demo mode.
        Assert.Equal("Wrong user name or license number!", MessageAfterClick(tool.Controls("B_activatePaste")))
        tool.Controls("T_user").Text = ""
        Assert.Equal("Please, fill in user name and license number correctly!", MessageAfterClick(tool.Controls("B_activatePaste")))
        Assert.StartsWith("Your software runs in demo mode.", tool.Controls("L_licStatus").Text)
    End Sub

    <Fact>
    Public Sub SetRegistryStoresLicenceForTheFamily()
        Dim tool As New TBLicenseTool("softDesk", Family)
        tool.setRegistry("Tester Two", "9-8-7", Family)
        Using record = Registry.Users.OpenSubKey(RecordPath)
            Assert.Equal("Tester Two", record.GetValue("LicName"))
            Assert.Equal("9-8-7", record.GetValue("LicId"))
        End Using
        ' A second call overwrites the values for the same family.
        tool.setRegistry("Tester Three", "6-5-4", Family)
        Assert.Equal("Tester Three", Registry.Users.OpenSubKey(RecordPath).GetValue("LicName"))
    End Sub

End Class

''' <summary>
''' A license activation form for one installed program family, built on values stored in the
''' registry under the LocalSystem (S-1-5-18) user hive. The constructor unlocks the form only when
''' the caller's key matches the built-in key and the family has an installed-product entry; on
''' Load, an unlocked form gathers the stored user name, stored key and a machine code taken from
''' WMI, while a locked form shows only a message. evalLic decodes a license key against the machine
''' code and product, and a key is accepted when the decoded text equals the user name. Pasting a
''' valid key writes the name and key back to the registry.
''' </summary>
Public Class TBLicenseTool

    Private pKey As String = "softDesk"
    Private unlocked As Boolean = False
    Private lockText As String = "Component is locked!"

    Private progFam As String
    Private product As String

    Private progVersion As String
    Private serial As String
    Private userName As String
    Private licKey As String
    Private appPath As String
    Private validChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZÅÄÖabcdefghijklmnopqrstuvwxyzåäö0123456789_-"

    Public Sub New(key As String, programFamily As String)

        MyBase.New()

        'This call is required by the designer.

        InitializeComponent()

        ' If the key does not match, unlocked stays False and lockText keeps its default, so Load
        ' shows the default locked message.
        If key = pKey Then

            progFam = programFamily

            If progFam = "" Then
                lockText = "Installed product not found!"
                unlocked = False
            Else
                ' The product string comes from the LicApp value; evalLic later needs at least six
                ' of its characters.
                product = getInstalledVersion(progFam)

                If product = "" Then
                    lockText = "Installed product not found!"
                    unlocked = False
                Else
                    unlocked = True
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' The state set in the constructor picks the branch: unlocked forms are filled from the
    ''' registry and WMI, locked forms lose all their controls.
    ''' </summary>
    Private Sub init(sender As Object, e As System.EventArgs) Handles Me.Load

        If unlocked = True Then

            initForm()

            appPath = My.Application.Info.DirectoryPath & "\"

            progVersion = getMSIVersion(progFam)

            serial = getSerial()

            userName = getUserName(progFam)

            licKey = getUserId(progFam)

            T_user.Text = userName
            T_code.Text = serial
            T_licenseKey.Text = licKey

            ' The status text changes only when the stored key decodes back to the stored user
            ' name on this machine.
            If evalLic(serial, licKey, product) = userName Then
                L_licStatus.Text = "Your application has a valid activated license!"
            End If

        Else

            Me.Controls.Clear()
            Dim Label As New Label
            Label.Text = lockText
            Label.AutoSize = False
            Label.TextAlign = ContentAlignment.MiddleCenter
            ' The label is 20 pixels high, so a top of half the height minus 10 centres it
            ' vertically; a 300-pixel-high form puts it at 140.
            Label.SetBounds(0, Me.Size.Height / 2 - 10, Me.Size.Width, 20)

            Me.Controls.Add(Label)

        End If

    End Sub

    ''' <summary>
    ''' Key parts are separated by "-", and each part gives one character of output. For the first
    ''' six parts, the part is divided by the machine digit, and the code of the matching product
    ''' character is subtracted from the result. For example, part "1490" with digit 10 gives 149,
    ''' and minus 65 for product character "A" gives 84, which is "T". The machine digits repeat
    ''' every eight parts through P.
    ''' </summary>
    Private Function evalLic(cpuId As String, nyckel As String, prod As String) As String

        Dim idVal(7) As Integer
        Dim nykPart, ProdtTA As System.Array
        Dim str, nyckelOut As String
        Dim n As Integer
        Dim P As Integer

        nyckelOut = ""

        ' getId reads the first eight characters of cpuId, so the machine code must have at least
        ' that many. This call is outside the Try below.
        idVal = getId(cpuId)

        nykPart = nyckel.Split("-")
        ProdtTA = prod.ToCharArray

        P = 0

        For n = 0 To nykPart.Length - 1


            Try
                ' A product shorter than six characters, a non-numeric part or a code out of range
                ' throws inside the Try, so that position becomes "-". A decoded name then fails
                ' to match any user name that has no "-" at that position.
                If n < 6 Then
                    str = Chr(Val(nykPart(n) / idVal(P)) - Asc(ProdtTA(n)))
                Else
                    str = Chr(Val(nykPart(n)) / idVal(P))
                End If

            Catch

                str = "-"
            End Try

            nyckelOut += str

            If P = 7 Then
                P = 0
            Else
                P += 1
            End If

        Next

        Return nyckelOut

    End Function

    ''' <summary>
    ''' Each of the first eight characters is read as a hex digit, so "A" gives 10 and "7" gives 7.
    ''' Anything Val cannot parse as hex gives 0, and 0 is turned into 1 so that evalLic never
    ''' divides by zero.
    ''' </summary>
    Private Function getId(idIn As String) As System.Array

        Dim idVal(7) As Integer
        Dim st As System.Array

        st = idIn.ToCharArray()

        For c As Object = 0 To 7
            idVal(c) = Val("&h" & st(c))
            If idVal(c) = 0 Then idVal(c) = 1
        Next

        Return idVal

    End Function

    ''' <summary>
    ''' A missing registry key makes OpenSubKey return Nothing; the call on it then throws, and the
    ''' Catch turns that into "". The same holds for the other registry readers below.
    ''' </summary>
    Private Function getMSIVersion(fam As String) As String

        Dim retVal As String
        Dim regVal As Microsoft.Win32.RegistryKey
        Dim regKey0 As Microsoft.Win32.RegistryKey

        regVal = Microsoft.Win32.Registry.Users

        Try
            regKey0 = regVal.OpenSubKey("S-1-5-18\Software\GalriMex\TB_License\" & fam, False)
            retVal = CStr(regKey0.GetValue("ProductVersion"))
            regKey0.Close()
            regKey0 = Nothing
            Return retVal
        Catch ex As Exception
            Return ""
        End Try

    End Function


    Private Function getInstalledVersion(fam As String) As String

        Dim retVal As String
        Dim regVal As Microsoft.Win32.RegistryKey
        Dim regKey0 As Microsoft.Win32.RegistryKey

        regVal = Microsoft.Win32.Registry.Users

        Try
            regKey0 = regVal.OpenSubKey("S-1-5-18\Software\GalriMex\TB_License\" & fam, False)
            retVal = CStr(regKey0.GetValue("LicApp"))
            regKey0.Close()
            regKey0 = Nothing
            Return retVal
        Catch ex As Exception
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Builds the machine code. It starts with the text after the last "-" of the OS serial number,
    ''' then adds the family, revision and processor type of each processor. Any WMI failure gives
    ''' "", and evalLic cannot decode a key against that.
    ''' </summary>
    Private Function getSerial() As String

        Try
            Dim mo As System.Management.ManagementObject
            Dim moc As System.Management.ManagementObjectCollection
            Dim mos As System.Management.ManagementObjectSearcher
            Dim s As String = ""

            mos = New System.Management.ManagementObjectSearcher("Select * From Win32_OperatingSystem")

            moc = mos.Get()

            For Each mo In moc
                s = mo("SerialNumber")
            Next

            s = s.Substring(s.LastIndexOf("-") + 1)

            mos = New System.Management.ManagementObjectSearcher("Select * From Win32_Processor")

            moc = mos.Get()

            For Each mo In moc
                s = s & mo("Family") & mo("Revision") & mo("ProcessorType")
            Next
            mos.Dispose()
            mos = Nothing
            mo.Dispose()
            mo = Nothing

            Return CStr(s)

        Catch ex As Exception
            Return ""
        End Try

    End Function

    Private Function getUserName(fam As String) As String

        Dim retVal As String = ""
        Dim regVal As Microsoft.Win32.RegistryKey
        Dim regKey0 As Microsoft.Win32.RegistryKey

        regVal = Microsoft.Win32.Registry.Users

        Try
            regKey0 = regVal.OpenSubKey("S-1-5-18\Software\GalriMex\TB_License\" & fam, False)
            retVal = CStr(regKey0.GetValue("LicName"))
            regKey0.Close()
            regKey0 = Nothing
            Return retVal
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Private Function getUserId(fam As String) As String

        Dim retVal As String = ""
        Dim regVal As Microsoft.Win32.RegistryKey
        Dim regKey0 As Microsoft.Win32.RegistryKey

        regVal = Microsoft.Win32.Registry.Users

        Try
            regKey0 = regVal.OpenSubKey("S-1-5-18\Software\GalriMex\TB_License\" & fam, False)
            retVal = CStr(regKey0.GetValue("LicId", ""))
            regKey0.Close()
            regKey0 = Nothing
            Return retVal
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Private Sub Link_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        Try

            Process.Start("http://www.galrimex.se/system/license/licenseinfo.asp?p=" & product)

        Catch ex As Exception
            MsgBox("Unable to open link that was clicked.", MsgBoxStyle.OkOnly, "PeldeLor License")
        End Try

    End Sub


    ''' <summary>
    ''' The request string joins user, code and product with ";". checkUserName does not allow ";"
    ''' in the user name, so the three fields stay separable.
    ''' </summary>
    Private Sub B_request_Click(sender As System.Object, e As System.EventArgs) Handles B_request.Click

        Try

            If checkUserName(T_user.Text) Then
                Try

                    Process.Start("http://www.galrimex.se/system/license/licenseForm.asp?string=" & T_user.Text & ";" & T_code.Text & ";" & product)

                Catch ex As Exception
                    MsgBox("Unable to create form.")
                End Try
            Else
                MsgBox("Invalid characters exists in your specified user name." & vbCrLf & "Please, only use following characters:" & vbCrLf & "A-Ö a-ö - _ or 'space'", MsgBoxStyle.OkOnly, "PeldeLor License")
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only letters from validChars, digits, "_", "-" and space are allowed. An empty name passes,
    ''' but the request button stays disabled until the name has six characters.
    ''' </summary>
    Private Function checkUserName(str As String) As Boolean
        Dim c As Char
        Dim chars As Char()
        chars = str.ToCharArray()

        For Each c In chars
            If validChars.Contains(c) = False And c <> " " Then
                Return False
            End If
        Next

        Return True

    End Function


    Private Sub B_activatePaste_Click(sender As System.Object, e As System.EventArgs) Handles B_activatePaste.Click
        ' Activation uses the current text box values rather than the values loaded at startup, so
        ' an edited code box changes the result of the decoding.
        If evalLic(T_code.Text, T_licenseKey.Text, product) = T_user.Text Then

            ' The registry is written before the activation page opens, so the local license is
            ' kept even if the browser fails to start.
            setRegistry(T_user.Text, T_licenseKey.Text, progFam)
            L_licStatus.Text = "Your application has a valid activated license!"

            Try
                Process.Start("http://www.galrimex.se/system/license/licenseActivation.asp?string=" & T_licenseKey.Text & ";" & product & ";" & progVersion)
            Catch ex As Exception
                MsgBox("Unable to connect.", MsgBoxStyle.OkOnly, "PeldeLor License")
            End Try

        Else
            ' An empty field gets its own message; otherwise a non-matching decode is reported as
            ' a wrong name or number.
            If T_user.Text = "" Or T_licenseKey.Text = "" Then
                MsgBox("Please, fill in user name and license number correctly!", MsgBoxStyle.OkOnly, "PeldeLor License")
            Else
                MsgBox("Wrong user name or license number!", MsgBoxStyle.OkOnly, "PeldeLor License")
            End If
        End If

    End Sub

    ''' <summary>
    ''' The key is first opened for writing. If it does not exist, OpenSubKey returns Nothing and
    ''' SetValue throws, so the Catch creates the key, reopens it and writes the same two values.
    ''' Errors raised inside the Catch are not handled here.
    ''' </summary>
    Sub setRegistry(licName As String, licId As String, fam As String)

        Dim regKey0, regKey1, regKey2 As Microsoft.Win32.RegistryKey
        Dim regVal As Microsoft.Win32.RegistryKey

        regVal = Microsoft.Win32.Registry.Users

        Try

            regKey0 = regVal.OpenSubKey("S-1-5-18\Software\GalriMex\TB_License\" & fam, True)

            regKey0.SetValue("LicName", licName)
            regKey0.SetValue("LicId", licId)

            regKey0.Flush()
            regKey0.Close()

            regKey0 = Nothing

        Catch ex As Exception

            regKey1 = regVal.CreateSubKey("S-1-5-18\Software\GalriMex\TB_License\" & fam)
            regKey1.Flush()
            regKey1.Close()

            regKey1 = Nothing

            regKey2 = regVal.OpenSubKey("S-1-5-18\Software\GalriMex\TB_License\" & fam, True)

            regKey2.SetValue("LicName", licName)
            regKey2.SetValue("LicId", licId)

            regKey2.Flush()
            regKey2.Close()

            regKey2 = Nothing

        End Try

    End Sub

    Private Sub initForm()

        B_request.ForeColor = Color.FromArgb(0, 103, 178)
        B_activateOnline.ForeColor = Color.FromArgb(0, 103, 178)
        B_activatePaste.ForeColor = Color.FromArgb(0, 103, 178)

    End Sub

    Private Sub T_user_TextChanged(sender As System.Object, e As System.EventArgs) Handles T_user.TextChanged

        ' Six characters is the least a user name may have before a license can be requested.
        If T_user.Text.Length >= 6 Then
            P_lic1.Image = My.Resources.Green
            B_request.Enabled = True
        Else
            P_lic1.Image = My.Resources.Gray
            B_request.Enabled = False
        End If

    End Sub

    Private Sub T_licenseKey_TextChanged(sender As System.Object, e As System.EventArgs) Handles T_licenseKey.TextChanged

        ' Any non-empty key enables activation; its format is checked only by evalLic.
        If T_licenseKey.Text <> "" Then
            P_lic3.Image = My.Resources.Green
            B_activatePaste.Enabled = True
        Else
            P_lic3.Image = My.Resources.Gray
            B_activatePaste.Enabled = False
        End If

    End Sub


End Class

Option Strict Off
Option Explicit On
Module RegistrationASP
    Private sSort As String
    Private bAscending As Boolean
    Private sResponse As String
    Private bWifi As Boolean
    ''' <summary>
    ''' Entry point that passes the request object straight to RenderRegistrationPage and returns
    ''' its HTML unchanged.
    ''' </summary>
    Public Function RegistrationPage(ByVal RequestObject) As String
        Return RenderRegistrationPage(RequestObject)
    End Function
    ''' <summary>
    ''' Builds the whole page in one FastString: a header, then a post form named control whose body
    ''' AddSelect fills. Any exception is logged and "" is returned, so callers get either the full
    ''' page or an empty string.
    ''' </summary>
    Public Function RenderRegistrationPage(ByVal oRequest As Object) As String
        Dim sPage As String

        Try
            Using fs As New FastString()
20:             fs.Add("<html><head>")
30:             If excludeHeaderAndFooter = False Then
                    ' The header title is "Registration" followed directly by gDisplayVersion.
                    ' When excludeHeaderAndFooter is set, the else branch uses a minimal header
                    ' with an empty title instead.
                    Using stDescription As New FastString()
40:                     With stDescription
50:                         .Add("Registration")
60:                         .Add(gDisplayVersion)
70:                         fs.Add(CustomHeader(.Value, gOnLoad, bca, "", styleSheet, "", "", "", "", "", "", oRequest))
                            .Dispose()
80:
                        End With
                    End Using
90:
                Else
100:                fs.Add(HTMLIncludes.CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
110:
                End If

120:            fs.Add("<div><center><small>")

130:            fs.Add("<form name='control' method='post'>")
150:            AddSelect(fs, oRequest)
480:            fs.Add("</form>")
490:            sPage = fs.Value
                ' sPage is read from fs before fs is disposed, and the return happens only after
                ' the Using block has ended.
                fs.Dispose()
            End Using

            Return sPage

        Catch ex As Exception
520:        hsWritelogEx("dalraTo", "RegistrationASP", ex.Message)
            ' Errors are logged under the source name "RegistrationASP", not under this method's
            ' own name.
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Handles a posted form and renders its body. It merges the posted fields with stored ini
    ''' values, runs a Register or Trial action if one was posted, and works out the license status.
    ''' It then writes a table with the status, the input fields and the buttons. On an exception,
    ''' fs keeps whatever was already added.
    ''' </summary>
    Private Sub AddSelect(ByRef fs As FastString, ByVal oRequest As Object)
        Dim DaysLeft As Integer
        Dim d As String
        Dim sInstallationDate As String
        Dim ini As IniTool
        Dim sLicense As String
        Dim sLicenseData As String
        Dim ModuleEnabled As Boolean
        Dim RegisterButton As String
        Dim sTrialText As String
        Dim sResult As String
        Dim b As Boolean
        Try
            Dim sContactInfo As String
            Dim Zipcode As String
            Dim serialnumber As String
            Const BLANK As String = "&nbsp;"
            ' The posted zip code wins over the stored one. An empty post falls back to the stored
            ' value, and a changed value is passed through ZipCode_Change before it is saved.
            Zipcode = hsForm(oRequest, "zipcode")

            If Zipcode = "" Then
                Zipcode = hs.GetIniSetting("Homeseer Devices", "zipcode", "", "dalraTo.ini")
            ElseIf hs.GetIniSetting("Homeseer Devices", "zipcode", "", "dalraTo.ini") <> Zipcode Then
30:             Zipcode = ZipCode_Change(Zipcode)
43:             hs.SaveIniSetting("Homeseer Devices", "ZipCode", Zipcode, "dalraTo.ini")
            End If

            serialnumber = hsForm(oRequest, "serialnumber")

            ' The serial number is stored in dalraTo_License.ini under Control Systems/SERIALNUM.
            ' It is used only when the form field is empty, and the contact info below follows the
            ' same rule.
            If serialnumber = "" Then serialnumber = hs.GetIniSetting("Control Systems", "SERIALNUM", "", "dalraTo_License.ini")

            sContactInfo = hsForm(oRequest, "contactinfo")

            If sContactInfo = "" Then sContactInfo = hs.GetIniSetting("Control Systems", "sContactInfo", "", "dalraTo_License.ini")

            d = ""
            ' Register is checked before Trial, so only one action runs per post. d holds the text
            ' RegistrationClick returns, which is shown later. A Trial post also sets
            ' rtbTrialButtonPressed.
            If hsForm(oRequest, "Register") <> "" Then
                d = Registration.RegistrationClick(serialnumber, sContactInfo, Zipcode)
            ElseIf hsForm(oRequest, "Trial") <> "" Then
                Registration.TrialClick()
                rtbTrialButtonPressed = True
            End If

            ' CheckRegistration returns "" for unregistered, "TRL" for trial, and anything else
            ' for registered. "TRL" gives bTrial=True and bRegistered=False with the button still
            ' labelled "Register Now". Any other non-empty result gives "Update Registration".
            bTrial = False
            sResult = Registration.CheckRegistration()
            bRegistered = (sResult <> "")
510:        sTrialText = "Register Now"
            If sResult = "TRL" Then
                bRegistered = False
                bTrial = True
            ElseIf bRegistered Then
490:            sTrialText = "Update Registration"
520:
            End If
            ' TrialText defaults to a non-breaking space, so the trial cell is never empty.
            Dim TrialText As String
            TrialText = BLANK
            sTrialButton = "Trial"

            ' b is True only when the application setting License/Trial is absent.
            b = GetSetting(My.Application.Info.Title, "License", "Trial", "") = "" 'it hasn't been started if this setting doesn't exist.
            ' Only unregistered installs read the license from sConfigPath. A registered install
            ' leaves ModuleEnabled False, so only the Register button appears.
            If bRegistered = False Then
360:            ini = New IniTool
370:            ini.Load(sConfigPath)
380:            sLicense = ini.Read("Control Systems", "License", "none")
                ' With no stored license and no trial marker, the first trial is offered and
                ' enabled.
                If sLicense = "none" And b Then
                    TrialText = "Trial not yet started"
                    sTrialButton = "1st 15 Day Trial"
                    ModuleEnabled = True
                Else
                    ' A trial marker without a license skips decryption. It jumps to ReadLicense
                    ' with an empty date, so IsDate fails and, because b is False, the result is
                    ' "Evaluation Expired due to Invalid Key".
                    If sLicense = "none" Then
                        sInstallationDate = ""
                        RegisterButton = ""
                        GoTo ReadLicense
                    End If
461:                sLicenseData = DeCryptVBS(sLicense, "License")
640:                RegisterButton = sLicenseData.Substring(0, 1)
650:                sInstallationDate = sLicenseData.Substring(2)
660:
' The decrypted data holds the trial number in its first character and the installation date from
' index 2 on. DaysLeft = 15 + DateDiff(day, Now, install), which is negative for past dates:
' installed 10 days ago gives 15-10=5 days left, and 16 days ago gives -1, which means expired.
' Once expired, trial 1 offers the 2nd trial, trial 2 offers the 3rd, and any other value disables
' the trial.
ReadLicense:

670:                If IsDate(sInstallationDate) And GetSetting(My.Application.Info.Title, "License", "Trial", "") = sLicense Then
680:                    DaysLeft = 15 + CInt(DateDiff(DateInterval.Day, Now, CDate(sInstallationDate)))
690:                    If DaysLeft >= 0 Then
700:                        TrialText = DaysLeft & " Days Remaining on Evaluation Trial #" & RegisterButton
710:                        ModuleEnabled = True
720:                        bRegistered = True
730:                        bTrial = True
740:                        If RegisterButton = "1" Then
750:                            sTrialButton = "1st 15 Day Trial"
760:
                            ElseIf RegisterButton = "2" Then
770:                            sTrialButton = "2nd 15 Day Trial"
780:
                            ElseIf RegisterButton = "3" Then
790:                            sTrialButton = "3rd 15 Day Trial"
800:
                            End If
810:
                        Else
820:                        If RegisterButton = "1" Then
830:                            sTrialButton = "2nd 15 Day Trial"
840:                            ModuleEnabled = True
850:
                            ElseIf RegisterButton = "2" Then
860:                            sTrialButton = "3rd 15 Day Trial"
870:                            ModuleEnabled = True
880:
                            Else
890:                            sTrialButton = "Expired"
900:                            TrialText = "Evaluation Expired"
910:                            ModuleEnabled = False
920:
                            End If
930:
                        End If
                    Else
                        ' This branch is reached when the date does not parse or the stored Trial
                        ' setting differs from the license string. With no trial marker the first
                        ' trial is offered; otherwise the trial is disabled.
                        If b Then
                            ModuleEnabled = True
                            sTrialButton = "1st 15 Day Trial"
940:
                        Else
950:                        ModuleEnabled = False
960:                        TrialText = "Evaluation Expired due to Invalid Key"
970:
                        End If
                    End If

                End If
                ' The ini is closed only inside the unregistered branch, because that is the only
                ' place it is opened.
                ini.Close()
                ini = Nothing
            Else
                ModuleEnabled = False
            End If

            With fs
                ' The rest of the method emits a single table: an explanatory paragraph, the
                ' status line, the hardware IDs, the three input fields and the two buttons.
                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                .Add("<font color='white'><b>A registration code is needed to unlock the software.  The software will function for only 45 days without registration.  This code is obtained over the internet when the ""Register"" button is clicked.  This registration will generate a unique unlock code based upon identification of the hardware.<br>&nbsp;<br>The software will only run on the computer on which it was registered.  If this is not the computer which is intended to run, then it should be uninstalled and reinstalled on the desired computer.<br>&nbsp;<br>The registration will also send the encrypted unlock code, encryption key, and software serial number over the internet.  Only information displayed on this form will be transmitted during the registration process.  The encrypted information will be used to assure that future attempts to register with the same license on another computer will not be successful.  The serial number will be used to identify you should it be necessary to reset the registration to allow you to reinstall or move the software.  The contact information is optional and is only used in the case you should loose your registration codes and you desire to contact customer support for assistance in finding the code.</b></font>")
                .Add("<br>&nbsp;<br>")
                .Add("<center><font color='white' size= '+2'><b>")
                ' A response starting with "<html" is treated as a page rather than a message and
                ' is replaced by "Serial Number not Recognized".
                If d <> "" Then
                    If d.Substring(0, 5) = "<html" Then
                        d = "Serial Number not Recognized"
                    End If
                    .Add(d)
                    .Add("<br>&nbsp;<br>")
                End If


                ' An active trial (bTrial and bRegistered) or a full registration sets
                ' rtbHSLicenseVerified to True. A "TRL" result that is not registered, or no
                ' registration at all, only shows a prompt, and nothing here resets the flag.
                If bTrial Then
                    If bRegistered Then
                        .Add("Now Running as Trial")
                        rtbHSLicenseVerified = True
                    Else
                        .Add("Registration required before proceeding")
                    End If
                ElseIf bRegistered Then
                    .Add("Now Running as Fully Registered")
                    rtbHSLicenseVerified = True
                Else
                    .Add("Registration or Trial required to proceed")
                End If
                .Add("</b></font></center>")
                .Add("<br>&nbsp;<br>")
                .Add(FormatCell("Disk Volume ID = " & sVolumeID, TABLEHEADER, "1", "Center"))
                .Add(FormatCell("Network ID = " & sMAC, TABLEHEADER, "1", "Center"))
                .Add("</tr><tr>")
                .Add(FormatCell(BLANK, TABLEHEADER, "2", "Center"))
                .Add("</tr><tr>")
                ' The serial number and zip code are HTML-encoded inside their value attributes,
                ' so they post back unchanged on the next submit.
                .Add(FormatCell("Serial Number received with software&nbsp;" & _
                                    "<input type='text' size='30' name='serialnumber' value='" & System.Net.WebUtility.HtmlEncode(serialnumber) & "'>", TABLEHEADER, "2", "Center"))
                .Add("</tr><tr>")
                .Add(FormatCell("Zip code to identify general environmental conditions&nbsp;" & _
                                    "<input type='text' size='5' name='zipcode' value='" & System.Net.WebUtility.HtmlEncode(Zipcode) & "'>", TABLEHEADER, "2", "Center"))
                .Add("</tr><tr>")
                ' The contact info has its single and double quotes removed instead of encoded, so
                ' those characters are gone from the value posted next time.
                .Add(FormatCell("Contact Information to retieve regstration information in case it is lost<br>" & _
                                    "<input type='text' size='90' name='contactinfo' value='" & Replace(Replace(sContactInfo, "'", ""), """", "") & "'>", TABLEHEADER, "2", "Center"))
                .Add("</tr><tr>")
                .Add(FormatCell(BLANK, TABLEHEADER, "2", "Center"))
                .Add("</tr><tr>")
                .Add(FormatCell(BLANK, TABLEHEADER, "2", "Center"))
                .Add("</tr><tr>")
                ' The Trial button appears only when ModuleEnabled is set, labelled with the
                ' sTrialButton chosen above; otherwise only the status text shows. The Register
                ' button always appears, and posting either button triggers its action on the next
                ' render.
                If ModuleEnabled Then
31:                 .Add(FormatCell("<input type='submit' value='" & sTrialButton & "' name='Trial'><br>" & TrialText, TABLEHEADER, "1", "Center"))
                Else
32:                 .Add(FormatCell(TrialText, TABLEHEADER, "1", "Center"))
                End If
                .Add(FormatCell("<input type='submit' value='" & sTrialText & "' name='Register'>", TABLEHEADER, "1", "Center"))
                .Add("</tr></table>")
            End With
        Catch ex As Exception
70:         hsWritelogEx("dalraTo", "AddSelect", ex.Message)
        End Try

    End Sub
End Module

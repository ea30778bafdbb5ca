' Builds the HTML that wraps each generated page. XCustomHeader writes the head, the body tag and
' a logo bar with clock, date, time and optional sunrise and sunset cells, then appends the
' navigation links from AddSprinklerLinks; Xcustomfooter closes the body and html tags.
' AddSprinklerLinks reads a links file, drops entries according to RTData flags, and rewrites its
' root-relative attributes to absolute URLs using the host and port that GetServerIP takes from
' the request. GetServerIP caches the last host and port it found in GlobalData.gLastServerIP, so
' later requests without usable headers fall back to them. GlobalData.gHS2Page switches the header
' to a reduced form with only a stylesheet link and a body tag, and the footer to empty output.
' XFormatCell separately renders one table cell, adding a tooltip hook to header cells that have
' help text.
Option Strict Off
Option Explicit On
Imports System.IO


''' <summary>
''' Option Strict Off above is what lets oRequest be used late-bound through ServerVariables, and
''' lets the result of Int be stored in a Short without an explicit conversion.
''' </summary>
Module Headers
    ''' <summary>
    ''' Module-level settings shared by every caller. XCustomHeader overwrites USESECURITY with
    ''' "None" on each call, and fills USESLIDEINMENU only while it is empty.
    ''' </summary>
    Dim SYSDSN As String
    Dim ROWSTYLE As String
    Dim USESECURITY As String
    Dim LINKFILEEXT As String
    Dim DBTYPE As String
    Dim HSIP As String
    Dim EXTHSIP As String
    Dim FOOTERLINKRULE As String
    Dim USESLIDEINMENU As String
    Dim AUDREYROWSTYLE As String
    Dim USESOUND As Boolean
    ''' <summary>
    ''' Declared without a type, so under Option Strict Off it is an Object.
    ''' </summary>
    Dim TOUCHSCREENIPS
    Dim DBNAME As String
    Dim DBUSERNAME As String
    Dim DBPASSWORD As String
    Dim DBSERVERIP As String
    Dim AudreyIPs As String

    '************************************************************************************************
    Const BodyBackGround As String = "#000000"
    Const BodyFontColor As String = "#FFFFFF"
    Const BodyMargin As Short = 0
    Const BodyOnLoad As String = ""
    Const FontFace As String = "Verdana, Arial, sans-serif"
    Const FontSize As String = "2"
    ''' <summary>
    ''' UseStyleSheet is also the default for USESLIDEINMENU and the value of both footer switches
    ''' in Xcustomfooter, so setting it to "Yes" adds the version and uptime footer div.
    ''' </summary>
    Const UseStyleSheet As String = "No"

    Const LogoBarBackGround As String = "#63639C"
    Const LogoBarColor As String = "#000000"

    Const LinkNormalColor As String = "#FFFFCC"
    Const LinkVisitedColor As String = "#FFFFCC"
    Const LinkActiveColor As String = "#FFFFCC"
    Const LinkFontStyle As String = "Bold"
    Const LinkFontFace As String = ""
    Const LinkFontSize As String = ""

    Const TableCellPadding As String = "2"
    Const TableCellSpacing As String = "2"
    Const TableAlignment As String = "Center"
    Const TableWidth As String = "98%"

    Const TableColBackGround As String = "#31639C"
    Const TableColFontColor As String = "#FFFFFF"
    Const TableColFontFace As String = "Verdana, Arial, sans-serif"
    Const TableColFontSize As String = "2"
    Const TableColFontStyle As String = "Bold"

    Const TableHdrBackGround As String = "#63639C"
    Const TableHdrFontColor As String = "#FFFFFF"
    Const TableHdrFontFace As String = "Verdana, Arial, sans-serif"
    Const TableHdrFontSize As String = "2"
    Const TableHdrFontStyle As String = "Bold"

    Const TableCCBackGround As String = "#000000"
    Const TableCCFontColor As String = "#FFFFFF"
    Const TableCCFontFace As String = "Verdana, Arial, sans-serif"
    Const TableCCFontSize As String = "2"
    Const TableCCFontStyle As String = ""

    Const TableROBackGround As String = "#C0C0C0"
    Const TableROFontColor As String = "#000000"
    Const TableROFontFace As String = "Verdana, Arial, sans-serif"
    Const TableROFontSize As String = "2"
    Const TableROFontStyle As String = ""

    Const TableREBackGround As String = "#949494"
    Const TableREFontColor As String = "#000000"
    Const TableREFontFace As String = "Verdana, Arial, sans-serif"
    Const TableREFontSize As String = "2"
    Const TableREFontStyle As String = ""

    Const PageTitleFontColor As String = "#FFFFFF"
    Const PageTitleFontFace As String = "Verdana, Arial, sans-serif"
    Const PageTitleFontSize As String = "4"
    Const PageTitleFontStyle As String = "Bold"

    Const HorzRuleColor As String = "#FFFFCE"

    Const ShowLinkBar As String = "Both"
    ''' <summary>
    ''' XCustomHeader sets this to "OldStyle" at the end of each full-page header.
    ''' </summary>
    Dim strShowFooterLinks As String
    Dim ShowFooterMenuRow As String
    Dim ShowFooterMenuRowPage As String

    Dim intUseINIFilesForSettings As Short

    ''' <summary>
    ''' Refreshed from GlobalData.hs on each XCustomHeader call just before the logo bar reads them,
    ''' so they hold the values from the last header built.
    ''' </summary>
    Dim Sunrise As String
    Dim Sunset As String

    Dim intSecure As Short
    ''' <summary>
    ''' XCustomHeader declares its own local strCurrentUser, which hides this field, so building a
    ''' header leaves this field untouched.
    ''' </summary>
    Dim strCurrentUser As String
    Dim intPageLevel As Short

    ''' <summary>
    ''' Returns a whole number from intLowNum to intHighNum inclusive. Rnd() lies in [0,1), so for
    ''' high 6 and low 1 the expression is Int(6 * Rnd() + 1), which gives 1 through 6. Randomize()
    ''' reseeds from the system timer before each draw.
    ''' </summary>
    Public Function RandomNumber(ByVal intHighNum As Short, ByVal intLowNum As Short) As Short
        Randomize()
        RandomNumber = Int(((intHighNum - intLowNum) + 1) * Rnd() + intLowNum)
exitFunction:
        Exit Function
    End Function

    ''' <summary>
    ''' Renders one table cell. The attribute text (class, then colspan and align when given) is
    ''' built in s2, and any tooltip hook is written into s1 right after "&lt;td ", ahead of those
    ''' attributes. For ("Zone", "tablecell", "2", "left") the result is &lt;td class="tablecell"
    ''' colspan="2" align="left" &gt;Zone&lt;/td&gt; followed by CRLF. Any exception is logged and
    ''' yields an empty string.
    ''' </summary>
    Public Function XFormatCell(ByVal strTextString As String, ByVal strFormatType As String _
                                , ByVal strColSpan As String, ByVal strAlign As String) As String
        Dim strRC As String
        Dim iPos As Integer

        Try
            Using s1 As New FastString

                'Start HTML Tag
                Using s2 As New FastString
                    iPos = 40
                    s2.Add("class=""")
                    iPos = 50
                    s2.Add(strFormatType)
                    iPos = 60
                    s2.Add(""" ")
                    iPos = 70
                    ' An empty colspan or align leaves that attribute out entirely. Each attribute
                    ' written ends with a space, so the tag keeps a trailing space before ">".
                    If strColSpan <> "" Then iPos = 80 : s2.Add("colspan=""") : iPos = 90 : s2.Add(strColSpan) : iPos = 100 : s2.Add(""" ") : iPos = 110
                    iPos = 120
                    If strAlign <> "" Then iPos = 130 : s2.Add("align=""") : iPos = 140 : s2.Add(strAlign) : iPos = 150 : s2.Add(""" ") : iPos = 160

                    iPos = 170
                    s1.Reset_Renamed()

                    iPos = 180 : s1.Add("<td ")
                    iPos = 190

                    ' A tooltip is added only for header cells whose upper-cased format type
                    ' matches GlobalData.TABLEHEADER while GlobalData.bHeaderHelp is on, and whose
                    ' text does not already start with markup. The outer And evaluates all its
                    ' operands, but the inner AndAlso keeps Substring(0, 1) from running on an
                    ' empty caption.
                    If strFormatType.ToUpper = GlobalData.TABLEHEADER And GlobalData.bHeaderHelp = True And _
                        (strTextString <> "" AndAlso strTextString.Substring(0, 1) = "<") = False Then
                        iPos = 200
                        ' add onmouseover only if the field is a table heading and the setting is on or always
                        If GlobalData.HelpDictionary.ContainsKey(strTextString) Then
                            iPos = 210
                            ' the unload code should already be in there- so if lol is already running, then the tooltip is aborted
                            s1.Add(" onmouseover=""return overlib('" & GlobalData.HelpDictionary(strTextString) & "');"" onmouseout=""return nd();"" ")
                            iPos = 220
                        End If

                        iPos = 230
                    End If

                    ' meat and potatoes
                    iPos = 240 : s1.Add(s2.Value)
                    s2.Dispose()
                End Using

                ' The attributes are complete at this point; the start tag is closed and the
                ' caption and end tag are added after s2 has been released.
                iPos = 250 : s1.Add(">")
                iPos = 260 : s1.Add(strTextString)
                iPos = 270 : s1.Add("</td>")
                iPos = 280 : s1.Add(vbCrLf)
                iPos = 290 : strRC = s1.Value
                s1.Dispose()
            End Using

            XFormatCell = strRC
        Catch ex As Exception
            iPos = 330
            Common.hsWritelogEx("dalraTo", " FormatCell", ex.Message)
            XFormatCell = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the page head and the top of the body from positional strings: s1 is the title, s2
    ''' extra body attributes, s3 a background colour, s4 a background image URL (or "x" for none),
    ''' s5 the stylesheet path, s7 the refresh seconds and s8 markup placed in the head. oRequest is
    ''' passed on to GetServerIP and AddSprinklerLinks. Failures are logged and return an empty
    ''' string.
    ''' </summary>
    Public Function XCustomHeader(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal s4 As String, _
        ByVal s5 As String, ByVal s6 As String, ByVal s7 As String, ByVal s8 As String, ByVal s9 As String, _
        ByVal s10 As String, ByVal s11 As String, ByVal oRequest As Object) As String

        Dim strPageTitle As String
        Dim strPageTitleFont As String
        Dim strRefreshTime As String
        Dim strLogoBar As String
        Dim intCounter As Short
        Dim bLookback As Boolean
        Dim strBodyFont As String
        Dim strBodyHdr As String
        Dim strSprinklerSetupLinks As String
        Dim strStatLink As String
        Dim strServerIPPort(1) As String
        Dim strLinkIP As String
        Dim strFileName As String
        Dim strLinkBG As String
        Dim strLinkImg As String
        Dim strBodyStyle As String
        Dim strShowLogoBar As String
        Dim strPageColType As String
        Dim ApplyBodySettings As String
        Dim strCurrentUser As String
        Dim strRC As String
        Dim iPos As Integer

        Try
            iPos = 20
            strPageTitleFont = ""
            iPos = 30
            strBodyFont = ""
            iPos = 40
            ' Besides choosing the logo link below, this call also refreshes
            ' GlobalData.gLastServerIP.
            strServerIPPort = GetServerIP(oRequest)
            iPos = 50
            strBodyHdr = ""

            iPos = 60
            bLookback = False

            iPos = 80
            strPageTitle = s1
            iPos = 90
            ApplyBodySettings = "OldStyle"
            iPos = 100
            strRefreshTime = s7
            iPos = 110
            strShowLogoBar = s8
            iPos = 120
            ' Fixed at "Yes", so the NO_LOGO test further down does not match and the logo row is
            ' built on every full-page call.
            strPageColType = "Yes"
            iPos = 130
            strLinkBG = s2
            iPos = 140
            strLinkImg = s3
            iPos = 150
            strBodyStyle = s4
            iPos = 160
            strFileName = s5
            iPos = 170
            USESECURITY = "None"
            iPos = 180
            strCurrentUser = ""
            iPos = 190
            ' Defaults for empty input: a single-space title keeps the logo table condition below
            ' true, a refresh of "0" produces no refresh tag, and user "0" makes the title the
            ' logo table heading.
            If strPageTitle = "" Then iPos = 200 : strPageTitle = " " : iPos = 210
            iPos = 220
            If strRefreshTime = "" Then iPos = 230 : strRefreshTime = "0" : iPos = 240
            iPos = 250
            If strCurrentUser = "" Then iPos = 260 : strCurrentUser = "0" : iPos = 270
            iPos = 280
            ' USESLIDEINMENU is module state, so the first call sets it to UseStyleSheet and later
            ' calls keep whatever value it then holds.
            If USESLIDEINMENU = "" Then iPos = 290 : USESLIDEINMENU = UseStyleSheet : iPos = 300
            iPos = 310

            Sunrise = GlobalData.hs.Sunrise
            iPos = 320
            Sunset = GlobalData.hs.Sunset

            iPos = 330
            Using sl As New FastString
                iPos = 340
                ' This is the full-page form; the Else branch near the end covers the gHS2Page
                ' case.
                If Not GlobalData.gHS2Page Then
                    iPos = 350
                    ' A non-empty s4, including "x", suppresses the opening <html><head>, so in
                    ' that case the output starts at <title>.
                    If strBodyStyle = "" Then iPos = 360 : sl.Add("<html><head>") : iPos = 370

                    iPos = 380 : sl.Add("<title>") : iPos = 390 : sl.Add(strPageTitleFont) : iPos = 400 : sl.Add("   ")
                    ' The <title> element gets the title with HTML stripped, while the logo table
                    ' heading further down uses it as given.
                    iPos = 410 : sl.Add(Common.StripHTML(strPageTitle))
                    iPos = 420 : sl.Add("</title>")
                    ' insert a link for the selected style sheet
                    iPos = 430
                    ' The default stylesheet path applies only in this branch; the gHS2Page branch
                    ' writes whatever s5 held, even when it is empty.
                    If strFileName = "" Then iPos = 440 : strFileName = "dalraTo/styleNoBody.css" : iPos = 450
                    iPos = 460 : sl.Add("<link rel=""stylesheet"" type=""text/css"" href=""/") : iPos = 470 : sl.Add(strFileName) : iPos = 480 : sl.Add(""">")

                    ' set expiration to immediate. Only problem with this is it doesn't allow FORWARD button to be used, but who wants to?
                    iPos = 490 : sl.Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""0"">")
                    iPos = 500 : sl.Add("<meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")

                    iPos = 510
                    ' The test compares strings, not numbers: "30" and "2" sort after "1" and
                    ' qualify, while "1", "0" and "05" do not. IsNumeric then rejects text such as
                    ' "abc" that also sorts after "1". Both sides of And are always evaluated.
                    If (strRefreshTime > "1") And IsNumeric(strRefreshTime) Then iPos = 520 : sl.Add("<meta HTTP-EQUIV=""refresh"" CONTENT=""") : iPos = 530 : sl.Add(strRefreshTime) : iPos = 540 : sl.Add(""">") : iPos = 550
                    ' insert javascripts needed
                    iPos = 560
                    ' s8 is written verbatim into the head unless it is empty or one of the two
                    ' opt-out words, which are compared case-sensitively.
                    If strShowLogoBar <> "" And strShowLogoBar <> "No_Logo" And strShowLogoBar <> "no" Then iPos = 570 : sl.Add(strShowLogoBar) : iPos = 580

                    iPos = 590 : sl.Add("</head>") : iPos = 600 : sl.Add(vbCrLf)
                    ' add the body tag
                    iPos = 610
                    If strBodyHdr = "" Then
                        iPos = 620
                        strBodyFont = strLinkBG

                        iPos = 630
                        ' VB gives And priority over Or, so this reads: colour given, or image
                        ' given and not "x". Example: s2 empty, s3 "#000000" and s4 "img/bg.jpg"
                        ' give  style=" background-color: #000000;  background-image:
                        ' url(img/bg.jpg);" once the quote is closed below. An s4 of "x" on its
                        ' own adds nothing.
                        If strLinkImg <> "" Or strBodyStyle <> "" And strBodyStyle <> "x" Then iPos = 640 : strBodyFont = strBodyFont & " style=""" : iPos = 650 ' handle no background
                        ' the following two lines are needed to overwrite image if colors are to be used only
                        iPos = 660
                        If strLinkImg <> "" Then iPos = 670 : strBodyFont = strBodyFont & " background-color: " & strLinkImg & "; " : iPos = 680
                        iPos = 690
                        ' this next line will override the color above
                        If strBodyStyle <> "" And strBodyStyle <> "x" Then iPos = 700 : strBodyFont = strBodyFont & " background-image: url(" & strBodyStyle & ");" : iPos = 710
                        iPos = 720
                        ' This is the same condition as the opening step, so the quote is closed
                        ' exactly when it was opened.
                        If strLinkImg <> "" Or strBodyStyle <> "" And strBodyStyle <> "x" Then iPos = 730 : strBodyFont = strBodyFont & """" : iPos = 740
                        iPos = 750
                    End If
                    iPos = 760
                    ' strBodyHdr is set to "" at the start, so the attribute string built above
                    ' decides the body tag; when nothing is set, a bare <body> is written.
                    If strBodyHdr <> "" Then
                        iPos = 770 : sl.Add("<body ") : iPos = 780 : sl.Add(strBodyHdr) : iPos = 790 : sl.Add(">") : iPos = 800
                    ElseIf strBodyFont <> "" Then
                        iPos = 810 : sl.Add("<body ") : iPos = 820 : sl.Add(strBodyFont) : iPos = 830 : sl.Add(">") : iPos = 840
                    ElseIf strLinkBG <> "" Then
                        iPos = 850 : sl.Add("<body ") : iPos = 860 : sl.Add(strLinkBG) : iPos = 870 : sl.Add(">") : iPos = 880
                    Else
                        iPos = 890 : sl.Add("<body>") : iPos = 900
                    End If
                    iPos = 910 : sl.Add(vbCrLf)
                    ' add logobar/footer. If header on, then footer else bottom line on off
                    iPos = 920
                    ' sllb collects the logo row separately so it can be placed under a title row
                    ' whose colspan is known only once the cells are counted.
                    Using sllb As New FastString
                        iPos = 930 : strSprinklerSetupLinks = ""
                        iPos = 940
                        ' Because strCurrentUser is forced to "0" above, the page title becomes
                        ' the heading text unless it is exactly "n/a", which suppresses the whole
                        ' logo table.
                        If strCurrentUser = "0" Then
                            iPos = 950
                            If strPageTitle <> "n/a" Then iPos = 960 : strSprinklerSetupLinks = strPageTitle : iPos = 970
                            iPos = 980
                        End If
                        iPos = 990
                        If strPageColType <> "" AndAlso (strPageColType.ToUpper = "NO_LOGO" Or strPageColType.ToUpper = "NO_LOGO_SLIDE") Then
                            iPos = 1000
                        Else
                            iPos = 1010 : sllb.Add("<tr class=""logobar"">")
                            ' intCounter becomes the title row's colspan. It is incremented after
                            ' the clock, date, sunrise, sunset and logo cells but not after the
                            ' time cell, so it ends at 3, or at 5 when sunrise and sunset are
                            ' shown.
                            iPos = 1020 : intCounter = 0
                            iPos = 1030 : sllb.Add("<td><img height=""25"" src=""/") : iPos = 1040 : sllb.Add("dalraTo") : iPos = 1050 : sllb.Add("/clock.gif"" alt=""The time is ")
                            ' The clock image's alt text carries the current date and time in the
                            ' default string form of Now, while the next two cells show Today and
                            ' the time in GlobalData.gTimeFormat.
                            iPos = 1060 : sllb.Add(Now) : iPos = 1070 : sllb.Add(""" align=""absmiddle"" border=""0""></td>")
                            iPos = 1080 : intCounter = intCounter + 1
                            iPos = 1090 : sllb.Add("<td>") : iPos = 1100 : sllb.Add(Today) : iPos = 1110 : sllb.Add("</td>")
                            iPos = 1120 : intCounter = intCounter + 1
                            iPos = 1130 : sllb.Add("<td>") : iPos = 1140 : sllb.Add(Now.ToString(GlobalData.gTimeFormat)) : iPos = 1150 : sllb.Add("</td>")

                            iPos = 1160
                            ' Sunrise and sunset cells appear only when RTData.rtiVersion is
                            ' non-zero.
                            If Not RTData.rtiVersion = 0 Then
                                iPos = 1170 : sllb.Add("<td nowrap><img src=""/") : iPos = 1180 : sllb.Add("dalraTo") : iPos = 1190 : sllb.Add("/sunrise.gif"" height=""25"" alt=""Sunrise is at ") : iPos = 1200 : sllb.Add(Sunrise) : iPos = 1210 : sllb.Add("."" align=""absmiddle"" border=""0""> <b>Sunrise:</b> ") : iPos = 1220 : sllb.Add(Sunrise) : iPos = 1230 : sllb.Add("</td>")
                                iPos = 1240 : intCounter = intCounter + 1
                                iPos = 1250 : sllb.Add("<td nowrap><img src=""/") : iPos = 1260 : sllb.Add("dalraTo") : iPos = 1270 : sllb.Add("/sunset.gif"" height=""25"" alt=""Sunset is at ") : iPos = 1280 : sllb.Add(Sunset) : iPos = 1290 : sllb.Add("."" align=""absmiddle"" border=""0""> <b>Sunset:</b> ") : iPos = 1300 : sllb.Add(Sunset) : iPos = 1310
                                intCounter = intCounter + 1
                                iPos = 1320 : sllb.Add("</td>")
                                iPos = 1330
                            End If

                            iPos = 1340 : sllb.Add("<td align=""right"" colspan=""1"">")

                            iPos = 1350
                            ' There are three logo cases. A non-stand-alone parent with no known
                            ' host links to /dalraTo/status with the dalraTo/branelorSolutions
                            ' image; with a known host it links to GlobalData.gmcsLogoURL with the
                            ' kesmall image. A stand-alone parent links to gmcsLogoURL with the
                            ' dalraTo/branelorSolutions image.
                            If Not RTData.rtbParentIsStandAlone Then
                                iPos = 1360
                                If strServerIPPort(0) = "" Then
                                    iPos = 1370 : strLinkIP = "dalraTo/branelorSolutions"
                                    iPos = 1380 : strLogoBar = "<a href=""/dalraTo/status"" target=""_top""><img alt=""Link to Sprinkler Status""  width=""133"" height=""25"" src=""/"
                                    iPos = 1390
                                Else
                                    iPos = 1400 : strStatLink = strServerIPPort(0) & ":" & strServerIPPort(1) & "/stat"
                                    iPos = 1410 : strLinkIP = "kesmall"
                                    iPos = 1420 : strLogoBar = "<a href=""" + GlobalData.gmcsLogoURL + """ target=""_top""><img alt=""Link to User URL""  width=""133"" height=""25"" src=""/"
                                    iPos = 1430
                                End If
                                iPos = 1440
                            Else
                                iPos = 1450 : strLinkIP = "dalraTo/branelorSolutions"
                                iPos = 1460 : strLogoBar = "<a href=""" + GlobalData.gmcsLogoURL + """ target=""_top""><img alt=""Link to User URL""  width=""133"" height=""25"" src=""/"
                                iPos = 1470
                            End If

                            ' strLogoBar ends with src="/ so the image path becomes, for example,
                            ' src="/dalraTo/branelorSolutions.jpg".
                            iPos = 1480 : sllb.Add(strLogoBar) : iPos = 1490 : sllb.Add(strLinkIP) : iPos = 1500 : sllb.Add(".jpg"" border=""0""></a>")
                            iPos = 1510 : sllb.Add("</td></tr>")
                            iPos = 1520 : intCounter = intCounter + 1
                            iPos = 1530
                        End If
                        ' add title of selected page plus clock
                        iPos = 1540
                        ' The table is written only when there is both heading text and a logo
                        ' row. The heading uses the raw title, so any markup in s1 is rendered
                        ' here.
                        If strSprinklerSetupLinks <> "" And sllb.Value <> "" Then
                            iPos = 1550 : sl.Add("<table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%"" summary=""Logo Bar"">")
                            iPos = 1560 : sl.Add("<tr><td colspan=""") : iPos = 1570 : sl.Add(intCounter) : iPos = 1580 : sl.Add(""" class=""pagetitle"">") : iPos = 1590 : sl.Add(strPageTitle) : iPos = 1600 : sl.Add("</td></tr>")
                            iPos = 1610 : sl.Add(sllb.Value)
                            iPos = 1620 : sl.Add("</table>")
                            iPos = 1630
                        End If
                        sllb.Dispose()
                    End Using

                    iPos = 1640 : strShowFooterLinks = ApplyBodySettings
                    iPos = 1650
                Else                            ' we are only writing the style @ page level
                    ' In the gHS2Page form only the stylesheet link and a body tag coloured by s3
                    ' are written, with no head, title or logo bar; s5 is used exactly as passed.
                    iPos = 1660 : sl.Add("<link rel=""stylesheet"" type=""text/css"" href=""/")
                    iPos = 1670 : sl.Add(strFileName)
                    iPos = 1680 : sl.Add(""">")
                    iPos = 1690 : sl.Add("<body  style="" background-color: ")
                    iPos = 1700 : sl.Add(strLinkImg)
                    iPos = 1710 : sl.Add("; "">")
                    iPos = 1720
                End If

                iPos = 1730
                ' The links are appended in both forms. AddSprinklerLinks returns an empty string
                ' on its own failures, so a failure there adds nothing here rather than aborting
                ' the header.
                sl.Add(AddSprinklerLinks(oRequest))
                iPos = 1740
                strRC = sl.Value
                sl.Dispose()
            End Using

            XCustomHeader = strRC
        Catch ex As Exception
            iPos = 1780
            Common.hsWritelogEx("dalraTo", "XCustomHeader", ex.Message)
            iPos = 1790
            XCustomHeader = ""
        End Try
    End Function

    ''' <summary>
    ''' Produces the navigation links block. The file
    ''' GlobalData.gDataPath/HTML/GlobalData.gSprinklerLinks is read, entries are removed by exact
    ''' text match according to RTData flags, and root-relative attributes are rewritten against the
    ''' request's host and port. The result is empty when any comm test or weather ASP flag is set,
    ''' when the file is missing or empty, or on error.
    ''' </summary>
    Public Function AddSprinklerLinks(ByVal oRequest As Object) As String
        Dim strLinks As String
        Dim strServerIPPort(1) As String
        Dim iPos As Integer

        Try
            iPos = 20
            strServerIPPort = GetServerIP(oRequest)

            iPos = 30
            ' While any of these test or weather flags is set, the file is not read and the
            ' function returns an empty string.
            If RTData.rtbRain8NetCommTest Or RTData.rtbRain8UPBCommTest Or RTData.rtbEtherRainCommTest Or RTData.rtbWeatherASPActive Then
                iPos = 40
                strLinks = ""
                iPos = 50
            Else
                iPos = 60
                strLinks = FileContents(GlobalData.gDataPath + GlobalData.Slash + "HTML" + GlobalData.Slash + GlobalData.gSprinklerLinks)
                iPos = 70
            End If

            ' Develop verbose and ver2 can share a page. If the comm errors are enabled, then show the page for version 2
            iPos = 80
            If RTData.rtiVersion = 0 Then
                iPos = 90
                ' Each removal needs the exact text, including the leading " | " and the trailing
                ' CRLF; a line that differs in spacing, quoting or line ending stays in. Version 0
                ' drops the run list, touch area, run log, remote and weather entries.
                strLinks = Replace(strLinks, " | <a href=""/runlist"" target=""_top"">Run List</a>" + vbCrLf, "")
                iPos = 100
                strLinks = Replace(strLinks, " | <a href=""/toucharea"" target=""_top"">Touch Area</a>" + vbCrLf, "")
                iPos = 110
                strLinks = Replace(strLinks, " | <a href=""/log"" target=""_top"">Run Log</a>" + vbCrLf, "")
                iPos = 120
                strLinks = Replace(strLinks, " | <a href=""/remote"" target=""_top"">Remote Setup</a>" + vbCrLf, "")
                iPos = 121
                strLinks = Replace(strLinks, " | <a href=""/sensor"" target=""_top"">Weather Setup</a>" + vbCrLf, "")
                iPos = 130
            End If

            iPos = 140
            ' The xAP link is kept only when RTData.rtbXapBSC is set, and the Messages link only
            ' for a stand-alone parent.
            If Not RTData.rtbXapBSC Then
                iPos = 150
                strLinks = Replace(strLinks, " | <a href=""/xap"" target=""_top"">xAP Reporting</a>" + vbCrLf, "")
                iPos = 160
            End If
            ' if ip gateway, then needs to change

            iPos = 170
            If Not RTData.rtbParentIsStandAlone Then
                iPos = 180
                strLinks = Replace(strLinks, " | <a href=""/messages"" target=""_top"">Messages</a>" + vbCrLf, "")
                iPos = 190
            End If

            iPos = 340
            ' if the file is empty the page fails
            If strLinks <> "" Then
                iPos = 350
                ' Without a known host the links keep their root-relative form, and when debug
                ' logging is on they are logged with CRLF shown as "|".
                If strServerIPPort(0) <> "" Then
                    iPos = 360
                    If TCPServerModule.bTCPServer = False Then
                        Dim LinkType As String
                        ' gSSLPort is compared with the port as text, so https is chosen only on
                        ' an exact string match.
                        If GlobalData.gSSLPort = strServerIPPort(1) Then
                            LinkType = "https"
                        Else
                            LinkType = "http"
                        End If

                        iPos = 370
                        strLinks = Replace(strLinks, "=""/", "=""" & LinkType & "://" & System.Net.WebUtility.HtmlEncode(strServerIPPort(0)) & ":" & System.Net.WebUtility.HtmlEncode(strServerIPPort(1)) & "/dalraTo/dalraTo.asp?Page=")
                        iPos = 380
                    Else
                        iPos = 390
                        strLinks = Replace(strLinks, "=""/", "=""http://" & System.Net.WebUtility.HtmlEncode(strServerIPPort(0)) & ":" & System.Net.WebUtility.HtmlEncode(strServerIPPort(1)) & "/")
                        iPos = 400
                    End If
                    iPos = 410
                Else
                    iPos = 420
                    If RTData.rtbDebugLog Then iPos = 430 : Common.hsWritelog("dalraTo Debug", "Links=" & Replace(strLinks, vbCrLf, "|")) : iPos = 440
                    ' do nothing at this step
                    iPos = 450
                End If
                iPos = 460
                AddSprinklerLinks = strLinks
                Exit Function
            Else
                iPos = 480
                If RTData.rtbDebugLog Then iPos = 490 : Common.hsWritelog("dalraTo Debug", "No SprinklersLinks in " & GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & GlobalData.gSprinklerLinks) : iPos = 500
                iPos = 510
                AddSprinklerLinks = ""
            End If
        Catch ex As Exception
            iPos = 540
            Common.hsWritelogEx("dalraTo", "AddSprinklerLinks", ex.Message)
            iPos = 550
            AddSprinklerLinks = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a two-element array with the host in element 0 and the port in element 1. It tries
    ''' the Host server variable, then the Referer, then the ALL_RAW header block, and finally the
    ''' last pair cached in GlobalData.gLastServerIP. A host without a port gets "80". Each
    ''' non-empty host found is stored back into the cache, so later requests without usable headers
    ''' reuse it.
    ''' </summary>
    Function GetServerIP(ByVal oRequest As Object) As String()
        Dim varServerIO As String = ""
        Dim s1 As String
        Dim starthttp As Integer
        Dim tagLength As Short
        Dim colonToUse As Integer
        Dim comma As Integer
        Dim strIP(1) As String
        Dim iPos As Integer

        strIP(0) = ""
        strIP(1) = ""
        Try
            iPos = 20
            ' oRequest is late-bound, so any object exposing ServerVariables by name works here.
            varServerIO = oRequest.ServerVariables("Host")
            iPos = 30
            If varServerIO = "" Then
                iPos = 40 : varServerIO = oRequest.ServerVariables("Referer") : iPos = 50
                ' A Referer is a full URL, so only the host and port part is kept.
                If InStr(varServerIO, "://") > 0 Then varServerIO = varServerIO.Substring(InStr(varServerIO, "://") + 2)
                If InStr(varServerIO, "/") > 0 Then varServerIO = varServerIO.Substring(0, InStr(varServerIO, "/") - 1)
            End If
            iPos = 60
            If varServerIO <> "" Then
                iPos = 70
                ' The value is split at the first colon: "hsbox:8080" gives "hsbox" and "8080",
                ' and with no colon the port defaults to "80".
                starthttp = InStr(varServerIO, ":")
                iPos = 80
                If starthttp > 0 Then
                    iPos = 90
                    strIP(0) = Trim(varServerIO.Substring(0, starthttp - 1))
                    strIP(1) = Trim(varServerIO.Substring(starthttp))
                    iPos = 100
                Else
                    iPos = 110
                    strIP(0) = Trim(varServerIO)
                    strIP(1) = "80"
                    iPos = 120
                End If
                iPos = 130
                GlobalData.gLastServerIP = strIP
                iPos = 140
                GetServerIP = strIP
                iPos = 150
                Exit Function
            End If
            iPos = 170
            ' As a last resort, the raw header text is searched case-insensitively for ",host:"
            ' and, failing that, for "Referer:". tagLength is the length of the tag found, so the
            ' substring starts just after it.
            varServerIO = oRequest.ServerVariables("ALL_RAW")
            iPos = 180
            starthttp = InStr(1, varServerIO, ",host:", CompareMethod.Text)
            iPos = 190
            tagLength = 6
            iPos = 200
            If starthttp = 0 Then iPos = 210 : starthttp = InStr(1, varServerIO, "Referer:", CompareMethod.Text) : iPos = 220 : tagLength = 8 : iPos = 230
            iPos = 240
            If starthttp > 0 Then
                iPos = 250
                starthttp = starthttp + tagLength
                iPos = 260
                s1 = Replace(Replace(varServerIO.Substring(starthttp - 1), "http://", ""), "/", ",")
                iPos = 270
                colonToUse = InStr(1, s1, ":")
                iPos = 280
                comma = InStr(1, s1, ",")
                ' With no colon at all this block is skipped and the cached pair is used instead.
                ' A colon that appears only after the first comma gives port "80" and cuts the
                ' host at the comma.
                If colonToUse > 0 Then
                    If comma > 0 Then
                        If colonToUse < comma Then
                            strIP(1) = Trim(s1.Substring(colonToUse, comma - colonToUse - 1))
                        Else
                            strIP(1) = "80"
                        End If
                    Else
                        strIP(1) = "80"
                    End If
                    iPos = 290

                    If comma > 0 Then
                        iPos = 300
                        If colonToUse > 0 Then
                            iPos = 310
                            If comma < colonToUse Then
                                iPos = 320
                                colonToUse = comma
                                iPos = 330
                            End If
                            iPos = 340

                        Else
                            iPos = 350
                            colonToUse = comma
                            iPos = 360
                        End If
                        iPos = 370
                    Else
                        iPos = 380
                        If colonToUse = 0 Then iPos = 390 : colonToUse = s1.Length + 1 : iPos = 400
                        iPos = 410
                    End If
                    iPos = 420
                    strIP(0) = Trim(s1.Substring(0, colonToUse - 1))
                    iPos = 430
                Else
                    iPos = 440
                    strIP = GlobalData.gLastServerIP
                    iPos = 450
                End If
                ' Only a non-empty host refreshes the cache.
                If strIP(0) <> "" Then
                    iPos = 490
                    GlobalData.gLastServerIP = strIP
                End If
            Else
                strIP = GlobalData.gLastServerIP
            End If
            iPos = 500
            GetServerIP = strIP
            Exit Function
        Catch ex As Exception
            iPos = 520
            ' CR and LF are replaced with "|" and "~" so the raw header text logs on one line;
            ' whatever strIP held at the point of failure is returned.
            Common.hsWritelogEx("dalraTo", "GetServerIP " & Replace(Replace(varServerIO, vbCr, "|"), vbLf, "~"), ex.Message)
            iPos = 530
            GetServerIP = strIP
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole text of a file, or an empty string when the file is missing or reading
    ''' fails, in which case the failure is logged. FileShare.ReadWrite lets the read proceed while
    ''' another process has the file open for writing. StreamReader's default UTF-8 decoding, with
    ''' byte-order-mark detection, applies.
    ''' </summary>
    Public Function FileContents(ByVal strFilePath As String) As String
        Dim s1 As String
        Dim iPos As Integer

        Try
            iPos = 30
            If File.Exists(strFilePath) Then
                Using fs As New FileStream(strFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using sr As New StreamReader(fs)
                        s1 = sr.ReadToEnd
                        sr.Close()
                        sr.Dispose()
                    End Using
                    fs.Close()
                    fs.Dispose()
                End Using
                FileContents = s1
            Else
                FileContents = ""
            End If

            Exit Function
        Catch ex As Exception
            iPos = 240
            Common.hsWritelogEx("dalraTo", "FileContents", ex.Message)
            FileContents = ""
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Closes what XCustomHeader opened. In the full-page form it writes an optional footer div and
    ''' then &lt;/body&gt;&lt;/html&gt; plus CRLF; in the gHS2Page form it returns an empty string,
    ''' matching the header's reduced output. Both footer switches take their value from
    ''' UseStyleSheet, so the version and uptime div appears only when that constant is "Yes".
    ''' </summary>
    Public Function Xcustomfooter() As String
        Dim intLoadsToHs As Short
        Dim strShowHSUptime As String
        Dim strShowVersion As String
        Dim strFooterLinks As String
        Dim strRC As String
        Dim iPos As Integer

        Try
            Using s1 As New FastString
                iPos = 30
                If Not GlobalData.gHS2Page Then
                    iPos = 40
                    intLoadsToHs = 0
                    iPos = 50
                    strShowVersion = Headers.UseStyleSheet
                    iPos = 60
                    strShowHSUptime = Headers.UseStyleSheet
                    iPos = 70
                    strFooterLinks = ""
                    iPos = 80
                    If strShowVersion = "Yes" Then iPos = 90 : strFooterLinks = strFooterLinks & "Version: " & GlobalData.hs.Version & "<br>" : iPos = 100
                    iPos = 110
                    If strShowHSUptime = "Yes" Then iPos = 120 : strFooterLinks = strFooterLinks & "System Uptime: " & GlobalData.hs.SystemUpTime : iPos = 130
                    iPos = 140
                    If strFooterLinks <> "" Then iPos = 150 : s1.Add("<div class=""footer"">" & strFooterLinks & "</div>") : iPos = 160
                    iPos = 170 : s1.Add("</body></html>")
                    iPos = 180 : s1.Add(vbCrLf)
                    iPos = 190
                End If
                iPos = 200
                strRC = s1.Value
                s1.Dispose()
            End Using

            Xcustomfooter = strRC
        Catch ex As Exception
            iPos = 230
            Common.hsWritelogEx("dalraTo", "XCustomFooter", ex.Message)
            iPos = 240
            Xcustomfooter = ""
        End Try
    End Function
End Module

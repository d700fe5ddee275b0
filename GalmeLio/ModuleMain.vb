' Shared state and helpers for producing Form 16 PDFs and mailing them. Load_Options reads the
' options XML into gOptionsDt, first writing a default file if none exists, and Get_AH loads the
' alternate-headings table. GetOptions then copies the options row, the first deductor row and the
' custom titles into the public fields and creates the PDF folders. GenerateForm16 reads those
' fields to customize the one shared ReportDocument for an employee and export it as a PDF,
' spelling amounts through the numtowords, NumToWord, cWordG3, cWord3 and retWord chain. Three
' senders deliver files by Outlook automation, plain SMTP or authenticated SMTP with SSL, and each
' leaves its error text in gErrMail. All fields are module-wide globals, so these calls depend on
' running in that order.
Imports System.IO
Imports CrystalDecisions.Shared
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports Microsoft.Win32

Imports System.Net
Imports System.Text
Imports System.Text.Encoding


''' <summary>
''' Every member is Public and module-level, so any form reads and writes these values directly. A
''' value set by one call stays until another call replaces it, which is how the option, report and
''' mail routines below pass data to each other.
''' </summary>
Module ModuleMain
    Public gStatus As String = ""
    ''' <summary>
    ''' Folder of report templates and format XML files, built once from the executable's folder
    ''' when the module initializes. gAlterHeadingsXMLPath further down is built from it, which
    ''' works because module fields initialize in textual order and this one comes first.
    ''' </summary>
    Public sTemplatePath As String = My.Application.Info.DirectoryPath & "\data\format\"
    Public sImageLocation As String = My.Application.Info.DirectoryPath & "\data\Logo\"
    Public gImageExt As String = "None"

    Public gLogFilePath As String = My.Application.Info.DirectoryPath & "\data\Log Files\"
    Public isEditMode As Boolean = False
    Public IsConnectionAvbl As Boolean = False
    Public ThisComputerID As String


    ''' <summary>
    ''' The Options table loaded by Load_Options. GetOptions copies its row 0 into the g* fields,
    ''' and GenerateForm16 reads Is80Cert and the 80G texts from row 0 directly, so it must hold at
    ''' least one row before either runs.
    ''' </summary>
    Public gOptionsDt As DataTable
    Public gdtDeductor As DataTable
    Public gInputData As DataTable

    Public DataDirectory As String = "C:\Dallalin"
    Public RegFilePath As String = My.Application.Info.DirectoryPath & "\Dallalin.reg"

    Public FileNameStr As String = ""

    ''' <summary>
    ''' AYear is printed into the report's assessment-year fields and appended to the link input in
    ''' CreatemyITreturnLink. DBPath takes its first four characters only once, at initialization,
    ''' so assigning AYear later does not move DBPath.
    ''' </summary>
    Public AYear As String = "2010-11"
    Public FYear As String = "2009-10"
    Public DeductorName As String = ""
    Public DBPath As String = My.Application.Info.DirectoryPath & "\data\" & Microsoft.VisualBasic.Left(AYear, 4) & "\"
    Public FileDataPath = ""
    ''' <summary>
    ''' Built at initialization while FileDataPath is still empty, so the Data Source here stays
    ''' empty until this string is assigned again; changing FileDataPath alone does not rebuild it.
    ''' </summary>
    Public sConStr As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & FileDataPath & ";"
    ''' <summary>
    ''' Together with gSign, picks the footer text GenerateForm16 writes into Text73.
    ''' </summary>
    Public gIsRegister As Boolean = False
    Public gDallalinProductID As String = "<PRODUCT_ID>"
    ''' <summary>
    ''' FileNameStr is still empty here, giving C:\Dallalin\Form16\\2009\Unsigned. GetOptions
    ''' replaces both paths with the ones from the options file.
    ''' </summary>
    Public gUnsignedPath As String = "C:\Dallalin\Form16\" & FileNameStr & "\2009\Unsigned"
    Public gSignedPath As String = "C:\Dallalin\Form16\" & FileNameStr & "\2009\Signed"
    Public sSignedPath As String
    Public sUnsigned As String
    Public gAYFY As String

    Public gWhichForm As String = "Browse"
    ''' <summary>
    ''' gSign switches the signer, issuer and serial fields and the signed footer in GenerateForm16
    ''' and the closing prompt text; GetOptions sets it, gAddPwd and gPwd from the options row.
    ''' </summary>
    Public gSign As Boolean = False
    Public gAddPwd As Boolean = False
    ''' <summary>
    ''' Loaded from the options row's Pwd column by GetOptions and also used, trimmed, as the SMTP
    ''' login password in SendMailOneAttachment, so both uses share this one value.
    ''' </summary>
    Public gPwd As String

    Public gCertValidFrom As Date
    Public gCertValidTo As Date
    Public gOSName As String
    Public gCCEmailID As String

    Public gAuthEmpCode As String
    Public gAuthSignatory As String
    Public gForm16HeaderText As String
    Public gForm16DecText As String
    Public gFrom12BAText As String
    Public gAnnexureText As String
    ''' <summary>
    ''' Holder and issuer are printed trimmed and upper-cased, the serial number as stored, and only
    ''' on signed output.
    ''' </summary>
    Public gDSCHolder As String
    Public gDSCIssuer As String
    Public gDSCSerialNo As String
    Public gDSCThumbPrint As String
    Public gTotalPages As String

    Public gSchemaTableDeductor As DataTable
    Public gDeductorString As String

    Public connection As CrystalDecisions.Shared.IConnectionInfo

    Public gAuthPersonFather As String
    Public gAuthPersonDesignation As String

    ''' <summary>
    ''' GenerateForm16 both prints this text and passes it through CDec for numtowords, so it must
    ''' parse as a number or the export ends in the Catch and its message is returned.
    ''' </summary>
    Public gTotalTDSTotalTaxPaidOnPerquisite As String
    Public gCoveringPageText As String
    Public gForm16Note As String
    Public gForm12BANote As String
    Public gPageFooterName As String
    Public gPDFName As String

    Public gPreTDSDec As String
    ''' <summary>
    ''' Read through Val, so empty or non-numeric text counts as zero and leaves out the
    ''' previous-employer sentence of the declaration.
    ''' </summary>
    Public gPreEmplrTDS As String

    Public gTDSFrmPreEmplrTitle As String
    Public gHPTitle As String
    Public gOtherSrcIncome1 As String
    Public gOtherSrcIncome2 As String
    Public gOtherSrcIncome3 As String
    ''' <summary>
    ''' Holds Err.Description from the last failed send of any of the three mail functions; a
    ''' successful send does not clear it.
    ''' </summary>
    Public gErrMail As String
    Public gTAN As String
    ''' <summary>
    ''' Each row pairs a 'Sub Title', the name of a text object in report section 4, with a 'Custom
    ''' Heading'. GenerateForm16 applies the non-empty headings only when gIs12BAHeadsChanged is
    ''' True.
    ''' </summary>
    Public g12BAHeads As DataTable
    ''' <summary>
    ''' Kept as text from the options row and read through Val; GenerateForm16 resizes the logo only
    ''' when this height is exactly 1210.
    ''' </summary>
    Public gLogoHeight As String
    Public gLogoWidth As String
    Public IsCancelled As Boolean = False

    ''' <summary>
    ''' Annexure switches set by GetOptions; GenerateForm16 prints a page count of 3 plus one for
    ''' each of these two flags that is True.
    ''' </summary>
    Public gIsGenerateSalaryAnnx As Boolean = False
    Public gISgenerateForm12BA As Boolean = False
    ''' <summary>
    ''' When True and the previous-employer TDS is non-zero, GenerateForm16 adds the
    ''' previous-employer sentence to the Form 16 declaration.
    ''' </summary>
    Public gShowPreTDS As Boolean = True

    Public gLogfile As String = My.Application.Info.DirectoryPath & "\data\Form16Log.log"
    Public WhichTableToImport As String


    Public gIsMakeSysLive As Boolean = False
    Public gOtherProcess As Boolean = True
    Public gIs12BAHeadsChanged As Boolean = False
    Public gSaveReportLocation As String = My.Application.Info.DirectoryPath & "\data\ITReport.xls"

    ''' <summary>
    ''' Options XML location; Load_Options writes a default file here when none exists and then
    ''' loads it.
    ''' </summary>
    Public gOptionsPath As String = My.Application.Info.DirectoryPath & "\Data\Format\Options.xml"
    'gSoftwarePIN: this password is the membership proof of Software
    Public gSoftwarePIN As String

    Public gWhichCheck As String = ""
    Public gWchDedDetails As String = ""
    Public gPreEmplrIncome As String = ""
    ''' <summary>
    ''' Set by GetOptions from whether the deductor row's Logo column is DBNull; it chooses between
    ''' the two header layouts in GenerateForm16.
    ''' </summary>
    Public gIsLogoAvbl As Boolean = False
    Public gEvtWriteAccess As Boolean = False

    ''' <summary>
    ''' Within this module it only appears in the VerifyDatabase error message of GenerateForm16.
    ''' </summary>
    Public gFileDataPath As String = ""
    Public gSEFPassword As String = "<SEF_PASSWORD>"

    ''' <summary>
    ''' Alternate-headings table created by Get_AH. GetOptions reads the same file into it again and
    ''' takes five custom titles from it.
    ''' </summary>
    Public gAlter_Heads As DataTable
    Public gAlter_Heads_Path As String = My.Application.Info.DirectoryPath & "\Data\Format\Alter_Headings.xml"

    'gOptionsFilePath: In send Mail form user can specify own HTML body to send than data store in this path
    Public gOptionsFilePath As String = My.Application.Info.DirectoryPath & "\Data\Format\EmailOptions.xml"
    Public gFromEmailAddress As String
    Public gToEmailAddress As String
    Public gIsbodyHtml As Boolean = False
    Public gSubject As String
    Public gBody As String
    Public gAttachmentFilePath As String
    Public gRegisterForm As System.Windows.Forms.Form
    Public gIsFromOutLook As Boolean = False
    Public gIsFromSmtp As Boolean = False
    Public gFromEmailName As String
    Public gDeductorName As String = ""

    ''' <summary>
    ''' Display name given to every attachment in sendMAPImail.
    ''' </summary>
    Public gFormName As String = "Form16"
    Public gFileName As String
    Public gdtEmail As DataTable
    ''' <summary>
    ''' sendMAPImail treats any non-empty value as the switch to send the body as HTML; the path
    ''' itself is not read in this module.
    ''' </summary>
    Public gHTMLPath As String

    'Added On 24 Jan 2011
    Public gUpdateTable As New DataTable
    Public gDallalinRegistrationForm As New System.Windows.Forms.Form


    ''Internet credentials -- Added 13/05/2011
    Public gUserName As String

    'For MAil 
    Public gAllowSigning As Boolean = False
    Public gAllowMailing As Boolean = False
    ''' <summary>
    ''' Resolves to the same Format\Alter_Headings.xml file as gAlter_Heads_Path, reached through
    ''' sTemplatePath.
    ''' </summary>
    Public gAlterHeadingsXMLPath As String = sTemplatePath & "Alter_Headings.xml"

    Public gSelectCount As Int32
    Public gProgressrowCount As Int64
    Public gSelectedRecs As New DataTable
    ''' <summary>
    ''' One ReportDocument shared by every GenerateForm16 call. Each call overwrites its selection
    ''' formula and text objects, so a text a call does not set keeps what the template or an
    ''' earlier call left in it.
    ''' </summary>
    Public report As New CrystalDecisions.CrystalReports.Engine.ReportDocument

    Public g80GCertTitle As String
    Public g80GCertDesc As String

    Public gStartMailing As Boolean = False

    ''' <summary>
    ''' Fills the shared report with one employee's data and the globals set by GetOptions, then
    ''' exports it as a PDF to sPdfPath. It returns an empty string on success, or the exception
    ''' message after showing it, so callers test the result for emptiness. The report must already
    ''' be loaded, since every step reaches into its sections and named objects, and any name not
    ''' found in the template throws into the Catch.
    ''' </summary>
    Function GenerateForm16(ByVal EmpCode As String, ByVal sPdfPath As String) As String
        Dim sExportMsg As String = ""
        Dim sSop As String = ""
        Dim reportTXTobject As CrystalDecisions.CrystalReports.Engine.TextObject
        Dim LogoBox As CrystalDecisions.CrystalReports.Engine.BoxObject
        Dim NODSE_4 As CrystalDecisions.CrystalReports.Engine.FieldObject

        Dim ReportBlobFieldObj As CrystalDecisions.CrystalReports.Engine.BlobFieldObject

        Dim CrExportOptions As ExportOptions = New ExportOptions()
        Dim CrFormatTypeOptions As PdfRtfWordFormatOptions = New PdfRtfWordFormatOptions()
        Dim CrDiskFileDestinationOptions As DiskFileDestinationOptions = New DiskFileDestinationOptions()

        ' A failed verification is only reported; the method still goes on to customize and
        ' export.
        Try
            report.VerifyDatabase()
        Catch ex As Exception
            MsgBox("Error while verifying the database. Connection: " & gFileDataPath & vbCrLf & "Error: " & ex.ToString, MsgBoxStyle.Information)
        End Try

        Try
            ' Restricts the report to one employee. Single quotes are doubled, so a code such as
            ' A'1 becomes 'A''1' and stays one string literal in the formula.
            report.RecordSelectionFormula = "{F16.Employee_Serial_Number}='" & Replace(EmpCode, "'", "''") & "'"

            LogoBox = report.ReportDefinition.Sections(1).ReportObjects("Box6")
            NODSE_4 = report.ReportDefinition.Sections(1).ReportObjects("NameofDeductorSellerEmployer4")

            ' Positions are in twips. Without a logo the employer-name field starts near the left
            ' edge at 222, is 10419 wide and is centred. With a logo it moves right to 4033,
            ' narrows to 6534 and right-aligns, leaving the left side to the logo box.
            If gIsLogoAvbl = False Then
                NODSE_4.Left = 222
                NODSE_4.Width = 10419
                NODSE_4.ObjectFormat.HorizontalAlignment = CrystalDecisions.Shared.Alignment.HorizontalCenterAlign
                LogoBox.Left = 145
            Else
                NODSE_4.Left = 4033
                NODSE_4.Width = 6534
                NODSE_4.ObjectFormat.HorizontalAlignment = CrystalDecisions.Shared.Alignment.RightAlign
                LogoBox.Left = 3885
            End If

            ' Only a stored height of exactly 1210 resizes and repositions the logo; Val turns
            ' empty or non-numeric text into 0, so any other value keeps the template's logo size.
            If Val(gLogoHeight) = 1210 Then
                ReportBlobFieldObj = report.ReportDefinition.Sections(1).ReportObjects("Logo1")
                ReportBlobFieldObj.Width = CInt(Val(gLogoWidth))
                ReportBlobFieldObj.Height = CInt(Val(gLogoHeight))
                ReportBlobFieldObj.Top = 444
                ReportBlobFieldObj.Left = 145
            End If

            ' Unregistered signed copies get a red footer text and registered signed ones a plain
            ' one; when gSign is False, Text73 is not touched here.
            If gIsRegister = False And gSign = True Then
                reportTXTobject = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                reportTXTobject.Text = "Unregistered Version" & " | Digitally Signed"
                reportTXTobject.Color = Color.Red
            ElseIf gIsRegister = True And gSign = True Then
                reportTXTobject = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                reportTXTobject.Text = "Digitally Signed"
            End If

            ' The same AYear text goes into two objects of section 25.
            reportTXTobject = report.ReportDefinition.Sections(25).ReportObjects("F16AssessYear")
            reportTXTobject.Text = AYear
            reportTXTobject = report.ReportDefinition.Sections(25).ReportObjects("Text12")
            reportTXTobject.Text = AYear
            ' Signer, issuer and serial are written only for signed output, from the DSC fields,
            ' which must already hold the certificate details.
            If gSign = True Then
                reportTXTobject = report.ReportDefinition.Sections(25).ReportObjects("txtSigner")
                reportTXTobject.Text = Trim(UCase(gDSCHolder))
                reportTXTobject = report.ReportDefinition.Sections(25).ReportObjects("DSCIssuedBy")
                reportTXTobject.Text = Trim(UCase(gDSCIssuer))
                reportTXTobject = report.ReportDefinition.Sections(25).ReportObjects("DSCSerialNo")
                reportTXTobject.Text = gDSCSerialNo
            End If

            ' Is80Cert is compared as a Boolean, which the typed options schema provides; when
            ' True, the Donation subreport gets the 80G subject and body text from the same row.
            If gOptionsDt.Rows(0)("Is80Cert") = True Then
                reportTXTobject = report.Subreports("Donation").ReportDefinition.Sections(2).ReportObjects("txt80GSub")
                reportTXTobject.Text = gOptionsDt.Rows(0)("Cert80GSubject").ToString
                reportTXTobject = report.Subreports("Donation").ReportDefinition.Sections(2).ReportObjects("txt80GBody")
                reportTXTobject.Text = gOptionsDt.Rows(0)("Cert80GBody").ToString
            End If

            ' Page count is 3 plus one for each of the salary annexure and Form 12BA: both on
            ' gives 5, either one gives 4, neither gives 3.
            reportTXTobject = report.ReportDefinition.Sections(25).ReportObjects("NoofPages")
            If gIsGenerateSalaryAnnx = True And gISgenerateForm12BA = True Then
                reportTXTobject.Text = "5"
            ElseIf gIsGenerateSalaryAnnx = False And gISgenerateForm12BA = True Then
                reportTXTobject.Text = "4"
            ElseIf gIsGenerateSalaryAnnx = True And gISgenerateForm12BA = False Then
                reportTXTobject.Text = "4"
            ElseIf gIsGenerateSalaryAnnx = False And gISgenerateForm12BA = False Then
                reportTXTobject.Text = "3"
            End If

            reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("Form16DecText")

            ' Three declaration forms: with the previous-employer part enabled and non-zero
            ' previous TDS, either TDS only or income and TDS; otherwise the base sentence. Each
            ' amount is spelled by numtowords, e.g. 1234.5 gives 'Rupees One Thousand Two Hundred
            ' Thirty Four and Paise Fifty Only', with some doubled spaces.
            If gShowPreTDS = True And (Val(gPreEmplrTDS) <> 0) Then
                ' Unlike the TDS amount, gPreEmplrIncome goes through CDec without Val, so when
                ' non-empty it must be numeric or the export fails.
                If gPreEmplrIncome = "" Then
                    reportTXTobject.Text = "I, " & Trim(UCase(gAuthSignatory)) & " son / daughter of " & Trim(UCase(gAuthPersonFather)) & ", working in the capacity of " & UCase(Trim(gAuthPersonDesignation)) & ", " & gForm16HeaderText & " Rs. " & gTotalTDSTotalTaxPaidOnPerquisite & " (" & UCase(numtowords(CDec(gTotalTDSTotalTaxPaidOnPerquisite))) & ") " & gForm16DecText & "Further, a sum of Rs." & gPreEmplrTDS & " (" & UCase(numtowords(CDec(Val(gPreEmplrTDS)))) & ") has been deducted by the previous employer and is based on the declaration given by the employee. "
                Else
                    reportTXTobject.Text = "I, " & Trim(UCase(gAuthSignatory)) & " son / daughter of " & Trim(UCase(gAuthPersonFather)) & ", working in the capacity of " & UCase(Trim(gAuthPersonDesignation)) & ", " & gForm16HeaderText & " Rs. " & gTotalTDSTotalTaxPaidOnPerquisite & " (" & UCase(numtowords(CDec(gTotalTDSTotalTaxPaidOnPerquisite))) & ") " & gForm16DecText & "Further, a sum of Rs." & gPreEmplrIncome & " (" & UCase(numtowords(CDec(gPreEmplrIncome))) & ") was the previous employment Income and sum of Rs." & gPreEmplrTDS & " (" & UCase(numtowords(CDec(Val(gPreEmplrTDS)))) & ") has been deducted by the previous employer and is based on the declaration given by the employee. " & vbNewLine
                End If
            Else
                reportTXTobject.Text = "I, " & Trim(UCase(gAuthSignatory)) & " son / daughter of " & Trim(UCase(gAuthPersonFather)) & ", working in the capacity of " & UCase(Trim(gAuthPersonDesignation)) & ", " & gForm16HeaderText & " Rs. " & gTotalTDSTotalTaxPaidOnPerquisite & " (" & UCase(numtowords(CDec(gTotalTDSTotalTaxPaidOnPerquisite))) & ") " & gForm16DecText
            End If

            ' The Form 12BA declaration always uses the signatory details and DeductorName,
            ' upper-cased, followed by gFrom12BAText.
            reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("Form12BAText1")
            reportTXTobject.Text = "I, " & Trim(UCase(gAuthSignatory)) & " son / daughter of " & Trim(UCase(gAuthPersonFather)) & ", working in the capacity of " & UCase(Trim(gAuthPersonDesignation)) & ", do hereby declare on behalf of " & UCase(DeductorName) & ", " & gFrom12BAText
            reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("txtmyITreturnText")
            reportTXTobject.Text = gCoveringPageText

            reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("txtEmplrName")
            reportTXTobject.Text = Trim(gPageFooterName)

            ' Unsigned output replaces Text204 with the e-filing prompt; signed output leaves it
            ' as it stands.
            If gSign = False Then
                reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("Text204")
                reportTXTobject.Text = "Log on to efile.example to file your Income-tax return"
            End If

            ' Each custom title from the alternate-headings file replaces its label only when
            ' non-empty, otherwise the template label stays; the letters (a) to (d) are fixed per
            ' slot.
            If gTDSFrmPreEmplrTitle <> "" Then
                reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("LabelPEMP")
                reportTXTobject.Text = Trim(gTDSFrmPreEmplrTitle)
            End If
            If gHPTitle <> "" Then
                reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("HP")
                reportTXTobject.Text = "(a) Income under the Head '" & Trim(gHPTitle) & "')"
            End If
            If gOtherSrcIncome1 <> "" Then
                reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("OSI1")
                reportTXTobject.Text = "(b) Income under the Head '" & Trim(gOtherSrcIncome1) & "')"
            End If
            If gOtherSrcIncome2 <> "" Then
                reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("OSI2")
                reportTXTobject.Text = "(c) Income under the Head '" & Trim(gOtherSrcIncome2) & "')"
            End If
            If gOtherSrcIncome3 <> "" Then
                reportTXTobject = report.ReportDefinition.Sections(7).ReportObjects("OSI3")
                reportTXTobject.Text = "(d) Income under the Head '" & Trim(gOtherSrcIncome3) & "')"
            End If


            ' Both notes are written on every call, so an empty note blanks the template text.
            reportTXTobject = report.ReportDefinition.Sections(1).ReportObjects("Form16Note")
            reportTXTobject.Text = gForm16Note

            reportTXTobject = report.ReportDefinition.Sections(4).ReportObjects("Form12BA")
            reportTXTobject.Text = gForm12BANote

            ' Each row's 'Sub Title' must name an existing text object in section 4; an unknown
            ' name throws and ends the export.
            If gIs12BAHeadsChanged = True Then
                Dim index As Integer
                For index = 0 To g12BAHeads.Rows.Count - 1
                    If g12BAHeads.Rows(index)("Custom Heading").ToString <> "" Then
                        reportTXTobject = report.ReportDefinition.Sections(4).ReportObjects(g12BAHeads.Rows(index)("Sub Title").ToString)
                        reportTXTobject.Text = g12BAHeads.Rows(index)("Custom Heading").ToString
                    End If
                Next
            End If

            ' The whole report, with no page range, is exported as a PDF file at sPdfPath.
            CrExportOptions.ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
            CrFormatTypeOptions.UsePageRange = False
            CrExportOptions.ExportFormatOptions = CrFormatTypeOptions
            CrExportOptions.ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
            CrDiskFileDestinationOptions.DiskFileName = sPdfPath
            CrExportOptions.DestinationOptions = CrDiskFileDestinationOptions
            report.Export(CrExportOptions)

        Catch ex As Exception
            ' The message becomes the return value, so a non-empty result tells the caller the
            ' export failed.
            sExportMsg = ex.Message
            MsgBox("Error while exporting report to PDF. Error: " & ex.ToString, MsgBoxStyle.Critical)
        End Try

        Return sExportMsg

    End Function

    ''' <summary>
    ''' Builds a Base64 query for the e-filing link from sMTRPart, gDeductorString, AYear and a
    ''' closing ^, and hands the link back in sLink. Returns True when no exception occurs, and False
    ''' after showing the error.
    ''' </summary>
    Function CreatemyITreturnLink(ByVal EmpCode As String, ByVal sMTRPart As String, Optional ByRef sLink As String = "") As Boolean
        ' ASCII encoding turns any non-ASCII character of the input into '?' before it is
        ' Base64-encoded.
        Dim kEncoding As Text.Encoding = Encoding.ASCII
        Dim InputStr As String = ""
        Dim sMTRData As String = ""

        Try
            InputStr = sMTRPart & gDeductorString & AYear & "^"

            Dim NewData(Len(InputStr)) As Byte
            NewData = kEncoding.GetBytes(InputStr)
            ' The TAN, trimmed, goes first as RID, then the Base64 text of the bytes; e.g. the
            ' input 'X^' (bytes 88 and 94) becomes 'WF4='.
            sMTRData = "?RID=" & Trim(gTAN) & "&Input=" & System.Convert.ToBase64String(NewData)

            sLink = "http://www.efile.example/Default.aspx" & sMTRData

            CreatemyITreturnLink = True
        Catch ex As Exception
            MsgBox("Error While Creating Link CreatemyITreturnLink() For Employee ='" & EmpCode & "' Error:" & ex.Message, MsgBoxStyle.Critical)
            CreatemyITreturnLink = False
        End Try

    End Function

    ''' <summary>
    ''' Copies settings from gOptionsDt row 0 and the deductor row 0 into the globals GenerateForm16
    ''' reads, makes sure both PDF folders exist and picks up custom titles from the
    ''' alternate-headings file. Load_Options and Get_AH must have run first so gOptionsDt and
    ''' gAlter_Heads exist; otherwise the first access throws and the method returns False after a
    ''' message.
    ''' </summary>
    Function GetOptions() As Boolean
        Dim dtOptions As DataTable = Nothing
        Dim Index As Integer

        Try
            dtOptions = gOptionsDt
            ' An empty deductor table is only reported here; the Rows(0) reads further down then
            ' throw and the method returns False.
            If gSchemaTableDeductor.Rows.Count > 0 Then

            Else
                MsgBox("Unable to create Form16 'Deductor Details' not available", MsgBoxStyle.Critical)
            End If

            'signed path
            gSignedPath = dtOptions.Rows(0).Item("SignedPDFPath").ToString
            ' Folders come only from the options file. An empty path makes CreateDirectory throw,
            ' so both paths must be filled in for GetOptions to return True.
            If Not My.Computer.FileSystem.DirectoryExists(gSignedPath) Then
                My.Computer.FileSystem.CreateDirectory(gSignedPath)
            End If

            'unsigned path
            gUnsignedPath = dtOptions.Rows(0).Item("UnsignedPDFPath").ToString
            If Not My.Computer.FileSystem.DirectoryExists(gUnsignedPath) Then
                My.Computer.FileSystem.CreateDirectory(gUnsignedPath)
            End If
            If dtOptions Is Nothing Then

            Else

                ' Boolean columns assign directly because the options schema types them as
                ' xs:boolean; a DBNull in one of them throws on conversion.
                gSign = dtOptions.Rows(0).Item("IsSign")
                gAddPwd = dtOptions.Rows(0).Item("IsAddPwd")
                gPwd = dtOptions.Rows(0).Item("Pwd").ToString

                gIsGenerateSalaryAnnx = dtOptions.Rows(0).Item("IsSalaryAnnx")
                gISgenerateForm12BA = dtOptions.Rows(0).Item("IsForm12BA")

                gAuthEmpCode = gSchemaTableDeductor.Rows(0).Item("ResponsibleSerialNo").ToString
                gAuthSignatory = gSchemaTableDeductor.Rows(0).Item("ResponsibleNameofthePerson").ToString
                gAuthPersonFather = gSchemaTableDeductor.Rows(0).Item("ResponsibleFather").ToString
                gAuthPersonDesignation = gSchemaTableDeductor.Rows(0).Item("ResponsibleDesignationofthePerson").ToString

                gForm16HeaderText = dtOptions.Rows(0).Item("Form16TextHeader").ToString
                gForm16DecText = dtOptions.Rows(0).Item("Form16Text").ToString
                gFrom12BAText = dtOptions.Rows(0).Item("Form_12BA_Text").ToString
                gCoveringPageText = dtOptions.Rows(0).Item("Covering_Page_Text").ToString

                gForm16Note = dtOptions.Rows(0).Item("Form16_Note").ToString
                gForm12BANote = dtOptions.Rows(0).Item("Form12BA_Note").ToString

                gPageFooterName = dtOptions.Rows(0).Item("PageFooterName").ToString
                gPDFName = dtOptions.Rows(0).Item("PdfName").ToString
                ' The text 'True' or 'False' produced by ToString converts back to Boolean on
                ' assignment.
                gShowPreTDS = dtOptions.Rows(0).Item("IsShowTDSDeclaration").ToString
                gPreTDSDec = dtOptions.Rows(0).Item("TDSDeclaration")
                gIs12BAHeadsChanged = dtOptions.Rows(0).Item("Is12BAHeadsChanged")
                gLogoHeight = dtOptions.Rows(0).Item("LogoHeight").ToString
                ' 'Logowidth' finds the LogoWidth column because DataColumnCollection falls back
                ' to a case-insensitive match when no exact name exists.
                gLogoWidth = dtOptions.Rows(0).Item("Logowidth").ToString
                ' A DBNull logo selects the no-logo header layout in GenerateForm16.
                If IsDBNull(gSchemaTableDeductor.Rows(0).Item("Logo")) = True Then
                    gIsLogoAvbl = False
                Else
                    gIsLogoAvbl = True
                End If

            End If

            ' ReadXml needs gAlter_Heads to exist already, as Get_AH leaves it. If a Table_Column
            ' appears in more than one row the last row wins, and titles with no matching row keep
            ' their earlier values.
            gAlter_Heads.ReadXml(gAlter_Heads_Path)
            For Index = 0 To gAlter_Heads.Rows.Count - 1

                If gAlter_Heads.Rows(Index)("Table_Column").ToString = "TDS from Previous Employer" Then
                    gTDSFrmPreEmplrTitle = gAlter_Heads.Rows(Index)("Custom_Heading").ToString

                ElseIf gAlter_Heads.Rows(Index)("Table_Column").ToString = "House Income" Then
                    gHPTitle = gAlter_Heads.Rows(Index)("Custom_Heading").ToString

                ElseIf gAlter_Heads.Rows(Index)("Table_Column").ToString = "Other Source Income1" Then
                    gOtherSrcIncome1 = gAlter_Heads.Rows(Index)("Custom_Heading").ToString

                ElseIf gAlter_Heads.Rows(Index)("Table_Column").ToString = "Other Source Income2" Then
                    gOtherSrcIncome2 = gAlter_Heads.Rows(Index)("Custom_Heading").ToString

                ElseIf gAlter_Heads.Rows(Index)("Table_Column").ToString = "Other Source Income3" Then
                    gOtherSrcIncome3 = gAlter_Heads.Rows(Index)("Custom_Heading").ToString
                End If

            Next

            GetOptions = True
        Catch ex As Exception
            MsgBox("Error at GetOptions(). Error: " & ex.Message, MsgBoxStyle.Critical)
            GetOptions = False
        End Try

    End Function

    ''' <summary>
    ''' Strips the nine characters Windows forbids in file names, so 'A/B:C?' becomes 'ABC'. Spaces,
    ''' dots and all other characters stay, and an empty result is returned as it is.
    ''' </summary>
    Function ReplaceCharsinFilename(ByVal lPdfFileName As String) As String


        Try
            lPdfFileName = Replace(lPdfFileName, "/", "")
            lPdfFileName = Replace(lPdfFileName, "\", "")
            lPdfFileName = Replace(lPdfFileName, ":", "")
            lPdfFileName = Replace(lPdfFileName, "*", "")
            lPdfFileName = Replace(lPdfFileName, "?", "")
            lPdfFileName = Replace(lPdfFileName, """", "")
            lPdfFileName = Replace(lPdfFileName, "<", "")
            lPdfFileName = Replace(lPdfFileName, ">", "")
            lPdfFileName = Replace(lPdfFileName, "|", "")
        Catch ex As Exception
            MsgBox("Error at ReplaceCharsinFilename(). Error: " & ex.Message, MsgBoxStyle.Critical)
        End Try

        Return lPdfFileName

    End Function
    ''' <summary>
    ''' Loads the options XML into gOptionsDt, first writing a default file with an inline schema
    ''' when none exists. The schema makes the flag columns Boolean, which GetOptions and
    ''' GenerateForm16 rely on when they assign or compare them. It returns an empty string on
    ''' success or the full exception text; on failure gOptionsDt keeps its previous value.
    ''' </summary>
    Function Load_Options() As String
        Dim dts_XML As DataSet
        dts_XML = New DataSet
        Try

            If Not System.IO.File.Exists(gOptionsPath) Then
                Dim bdata As String
                ' Default document: the schema, then one Options row with both PDF paths empty and
                ' signing, Form 12BA, salary annexure and the 80G certificate switched on.
                bdata = "<?xml version=""1.0"" standalone=""yes""?><NewDataSet>" & _
                     "  <xs:schema id=""NewDataSet"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">" & _
                     "    <xs:element name=""Options"">" & _
                     "      <xs:complexType>" & _
                     "        <xs:sequence>" & _
                     "          <xs:element name=""UnsignedPDFPath"" minOccurs=""0"" msdata:Ordinal=""0"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""255"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""SignedPDFPath"" minOccurs=""0"" msdata:Ordinal=""1"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""255"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""IsForm12BA"" type=""xs:boolean"" msdata:Ordinal=""2"" />" & _
                     "          <xs:element name=""IsSalaryAnnx"" type=""xs:boolean"" msdata:Ordinal=""3"" />" & _
                     "          <xs:element name=""IsSalaryAnnxOrTable"" type=""xs:boolean"" msdata:Ordinal=""4"" />" & _
                     "          <xs:element name=""IsGenerateNoTDS"" type=""xs:boolean"" msdata:Ordinal=""5"" />" & _
                     "          <xs:element name=""IsSign"" type=""xs:boolean"" msdata:Ordinal=""6"" />" & _
                     "          <xs:element name=""IsDuplicate"" type=""xs:boolean"" msdata:Ordinal=""7"" />" & _
                     "          <xs:element name=""IsAddPwd"" type=""xs:boolean"" msdata:Ordinal=""8"" />" & _
                     "          <xs:element name=""Pwd"" minOccurs=""0"" msdata:Ordinal=""9"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""255"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""IsSampleForm"" type=""xs:boolean"" msdata:Ordinal=""10"" />" & _
                     "          <xs:element name=""Form16TextHeader"" minOccurs=""0"" msdata:Ordinal=""11"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""255"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""Form16Text"" minOccurs=""0"" msdata:Ordinal=""12"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""536870910"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""Form_12BA_Text"" minOccurs=""0"" msdata:Ordinal=""13"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""536870910"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""IsCreate17_1"" type=""xs:boolean"" msdata:Ordinal=""14"" />" & _
                     "          <xs:element name=""IsCreate17_2"" type=""xs:boolean"" msdata:Ordinal=""15"" />" & _
                     "          <xs:element name=""Sec_80G"" type=""xs:boolean"" msdata:Ordinal=""16"" />" & _
                     "          <xs:element name=""Sec_80GG"" type=""xs:boolean"" msdata:Ordinal=""17"" />" & _
                     "          <xs:element name=""LastF16MapPath"" minOccurs=""0"" msdata:Ordinal=""18"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""255"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""LastChallanMapPath"" minOccurs=""0"" msdata:Ordinal=""19"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">"
                bdata = bdata & _
                     "                <xs:maxLength value=""255"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""Last12BAMapPath"" minOccurs=""0"" msdata:Ordinal=""20"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""255"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""LastAnnexureMapPath"" minOccurs=""0"" msdata:Ordinal=""21"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""255"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""IsShow_Form16_Note"" type=""xs:boolean"" msdata:Ordinal=""22"" />" & _
                     "          <xs:element name=""IsShow_Form12BA_Note"" type=""xs:boolean"" msdata:Ordinal=""23"" />" & _
                     "          <xs:element name=""Covering_Page_Text"" minOccurs=""0"" msdata:Ordinal=""24"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""536870910"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""Form16_Note"" minOccurs=""0"" msdata:Ordinal=""25"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""536870910"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""Form12BA_Note"" minOccurs=""0"" msdata:Ordinal=""26"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""536870910"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""PageFooterName"" minOccurs=""0"" msdata:Ordinal=""27"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""536870910"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""PdfName"" minOccurs=""0"" msdata:Ordinal=""28"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""255"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""IsShowTDSDeclaration"" type=""xs:boolean"" msdata:Ordinal=""29"" />" & _
                     "          <xs:element name=""TDSDeclaration"" minOccurs=""0"" msdata:Ordinal=""30"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""536870910"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""Is12BAHeadsChanged"" type=""xs:boolean"" msdata:Ordinal=""31"" />" & _
                     "          <xs:element name=""LogoHeight"" minOccurs=""0"" msdata:Ordinal=""32"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""50"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""LogoWidth"" minOccurs=""0"" msdata:Ordinal=""33"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""50"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""LogoTop"" minOccurs=""0"" msdata:Ordinal=""34"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""50"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""LogoLeft"" minOccurs=""0"" msdata:Ordinal=""35"">" & _
                     "            <xs:simpleType>" & _
                     "              <xs:restriction base=""xs:string"">" & _
                     "                <xs:maxLength value=""50"" />" & _
                     "              </xs:restriction>" & _
                     "            </xs:simpleType>" & _
                     "          </xs:element>" & _
                     "          <xs:element name=""IsShowHCess"" type=""xs:boolean"" msdata:Ordinal=""36"" />" & _
                     "          <xs:element name=""Is80Cert"" type=""xs:boolean"" msdata:Ordinal=""37"" />" & _
                     "          <xs:element name=""_x0038_0GBody"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""39"" />" & _
                     "          <xs:element name=""_x0038_0GSubject"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""40"" />" & _
                     "          <xs:element name=""Cert80GBody"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""41"" />" & _
                     "          <xs:element name=""Cert80GSubject"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""42"" />"
                bdata = bdata & "        </xs:sequence>" & _
                     "        <xs:attribute name=""dataroot_Id"" type=""xs:int"" use=""prohibited"" />" & _
                     "      </xs:complexType>" & _
                     "    </xs:element>" & _
                     "    <xs:element name=""NewDataSet"" msdata:IsDataSet=""true"" msdata:MainDataTable=""Options"" msdata:UseCurrentLocale=""true"">" & _
                     "      <xs:complexType>" & _
                     "        <xs:choice minOccurs=""0"" maxOccurs=""unbounded"">" & _
                     "          <xs:element ref=""Options"" />" & _
                     "        </xs:choice>" & _
                     "      </xs:complexType>" & _
                     "    </xs:element>" & _
                     "  </xs:schema>" & _
                     "  <Options>" & _
                     "    <UnsignedPDFPath></UnsignedPDFPath>" & _
                     "    <SignedPDFPath></SignedPDFPath>" & _
                     "    <IsForm12BA>true</IsForm12BA>" & _
                     "    <IsSalaryAnnx>true</IsSalaryAnnx>" & _
                     "    <IsSalaryAnnxOrTable>true</IsSalaryAnnxOrTable>" & _
                     "    <IsGenerateNoTDS>false</IsGenerateNoTDS>" & _
                     "    <IsSign>true</IsSign>" & _
                     "    <IsDuplicate>false</IsDuplicate>" & _
                     "    <IsAddPwd>false</IsAddPwd>" & _
                     "    <Pwd />" & _
                     "    <IsSampleForm>false</IsSampleForm>" & _
                     "    <Form16TextHeader>do hereby certify that a sum of </Form16TextHeader>" & _
                     "    <Form16Text>has been deducted at source and paid to the credit of the Central Government. </Form16Text>" & _
                     "    <Form_12BA_Text>has been deducted at source and paid to the credit of the Central Government. I further certify that the information given above is true and correct based on the books of account, documents and other available records.</Form_12BA_Text>" & _
                     "    <IsCreate17_1>true</IsCreate17_1>" & _
                     "    <IsCreate17_2>true</IsCreate17_2>" & _
                     "    <Sec_80G>true</Sec_80G>" & _
                     "    <Sec_80GG>true</Sec_80GG>" & _
                     "    <IsShow_Form16_Note>false</IsShow_Form16_Note>" & _
                     "    <IsShow_Form12BA_Note>false</IsShow_Form12BA_Note>" & _
                     "    <Covering_Page_Text>You can click the link below, to electronically file your Income -tax return.The link would transfer your Form Data to the e-filing website of Dallalin (www.efile.example).On the website you can enter additional details of your Income and file your return electronically as per the provisions of the Income-Tax Department.</Covering_Page_Text>" & _
                     "    <Form16_Note>Income tax deducted in case of individual employee forms a part of total amount of monthly deposits.</Form16_Note>" & _
                     "    <Form12BA_Note>* ""Other benefits or amenties"" includes medical reimbursement exceeding Rs. 15,000/-.</Form12BA_Note>" & _
                     "    <PageFooterName>DALLALIN</PageFooterName>" & _
                     "    <PdfName />" & _
                     "    <IsShowTDSDeclaration>true</IsShowTDSDeclaration>" & _
                     "    <TDSDeclaration>I further certify that the information given above is true and correct based on the books of account, documents and other available records, which includes the declaration given by the employee.</TDSDeclaration>" & _
                     "    <Is12BAHeadsChanged>false</Is12BAHeadsChanged>" & _
                     "    <IsShowHCess>true</IsShowHCess>" & _
                     "    <Is80Cert>true</Is80Cert>" & _
                     "    <Cert80GBody>which is a voluntary contribution made by him/her and accordingly deducted from his/her salaryin financial year 2008-09 and paid in consolidation with our other employees contribution to said FUND vide one single Cheque No.944463 dt.04.12.2008 for Rs.6, 50,850/- drawn on HDFC Bank Limited, Mumbai.</Cert80GBody>" & _
                     "    <Cert80GSubject>""Chief Minister Relief Fund-Bihar""</Cert80GSubject>" & _
                     "  </Options></NewDataSet>"

                ' Written in append mode, which creates the file here because it was just found
                ' missing.
                My.Computer.FileSystem.WriteAllText(gOptionsPath, bdata, True)

            End If

            ' Schema and data are read together; the table named Options becomes gOptionsDt.
            dts_XML.ReadXml(gOptionsPath)
            gOptionsDt = dts_XML.Tables("Options")
            Load_Options = ""
        Catch ex As Exception
            Load_Options = ex.ToString()
        End Try


    End Function


    ''' <summary>
    ''' Loads the Alter_Headings table from gAlter_Heads_Path into a new DataSet and stores it in
    ''' gAlter_Heads. It returns an empty string or the exception message; if the file holds no
    ''' table of that name, gAlter_Heads becomes Nothing even though the result is empty.
    ''' </summary>
    Function Get_AH() As String
        Dim dts_XML1 As DataSet
        Try
            dts_XML1 = New DataSet
            dts_XML1.ReadXml(gAlter_Heads_Path)
            gAlter_Heads = dts_XML1.Tables("Alter_Headings")
            Get_AH = ""
        Catch ex As Exception
            Get_AH = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Concatenates str intD times, so ('0', 2) gives '00'; a count of zero or less returns an
    ''' empty string. cWordG3 uses it to build place values.
    ''' </summary>
    Function strReplicate(ByVal str As String, ByVal intD As Integer) As String
        ' ### create string with intD times the string St
        Dim s As String = ""
        Dim n As Integer
        For n = 1 To intD
            s = s & str
        Next
        strReplicate = s
    End Function

    ''' <summary>
    ''' Spells a rupee amount in words in the Indian system with Thousand, Lakh and Crore. The text
    ''' is split at the decimal point: the whole part goes through NumToWord, and the fraction is
    ''' padded or cut to two digits and read by cWord3 as paise. E.g. 12.5 gives 'Rupees Twelve and
    ''' Paise Fifty Only', with some doubled spaces.
    ''' </summary>
    Function numtowords(ByVal Num As Decimal) As String
        Dim sPaise As String = CStr(Num)
        Dim sCrAndRep As String
        Dim sPaiseOnly As String
        ' Zero returns early, because the word table maps 0 to an empty word.
        If Num = 0 Then
            numtowords = "Rupees Zero Only"
            Exit Function
        End If

        ' InStr returns the position of the point, and any non-zero position counts as True; e.g.
        ' a fraction of '123' is cut to '12' and '5' is padded to '50'.
        If InStr(1, sPaise, ".") Then
            sPaiseOnly = Mid(sPaise, InStr(1, sPaise, ".") + 1)
            If Len(sPaiseOnly) = 1 Then
                sPaiseOnly = sPaiseOnly & "0"
            End If
            If Len(sPaiseOnly) > 2 Then
                sPaiseOnly = Mid(sPaiseOnly, 1, 2)
            End If
            sPaise = Mid(sPaise, 1, InStr(1, sPaise, ".") - 1)

            ' sPaise = 1 compares the text numerically, so only a whole part of exactly 1 gets the
            ' singular 'Rupee'. A paise part of '00' is not greater than zero, so no paise words
            ' are added.
            sCrAndRep = IIf(sPaise = 1, "Rupee ", "Rupees ") + NumToWord(CDbl(sPaise)) + IIf(sPaiseOnly > 0, " and Paise" & cWord3(CDbl(sPaiseOnly)), "")
        Else
            sCrAndRep = IIf(sPaise = 1, "Rupee ", "Rupees ") + NumToWord(CDbl(sPaise))

        End If
        numtowords = sCrAndRep & " Only"
        numtowords = numtowords
    End Function

    ''' <summary>
    ''' Splits the digits into the last three, read by cWord3, and everything before them, read by
    ''' cWordG3 in Indian groups. E.g. 123456 gives cWordG3(123) = 'One Lakh Twenty Three Thousand'
    ''' and cWord3(456) = 'Four Hundred Fifty Six'.
    ''' </summary>
    Function NumToWord(ByVal Num As Decimal) As String
        Dim tString As String = CStr(Num)
        If Len(tString) <= 3 Then
            NumToWord = cWord3(CDbl(tString))
        Else
            NumToWord = cWordG3(CDbl(Mid(tString, 1, Len(tString) - 3))) & " " & cWord3(CDbl(Mid(tString, Len(tString) - 2)))
        End If
    End Function

    ''' <summary>
    ''' Reads the digits above the last three in Indian groups of two. An odd-length number first
    ''' takes one leading digit, then each pair is spelled by cWord3 and followed by its place word.
    ''' The place value is '1', zeros for the remaining digits and '000', looked up in retWord: two
    ''' digits left give 1000 'Thousand', four give 100000 'Lakh', six give 10000000 'Crore'. A zero
    ''' group is skipped, so 1000 here gives 'Ten Lakh' and no empty thousand.
    ''' </summary>
    Function cWordG3(ByVal Num As Decimal) As String
        Dim tRet As String = ""
        Dim tWord As String = ""
        Dim kNum As String = ""

        tRet = CStr(Num)

        If Len(tRet) Mod 2 Then
            kNum = CStr(CDbl(Mid(tRet, 1, 1)))
            If kNum <> "0" Then
                tWord = retWord(kNum)
                kNum = CStr(CDbl("1" & strReplicate("0", Len(tRet) - 1) & "000"))
                tWord = tWord & " " & retWord(kNum)
            End If
            tRet = Mid(tRet, 2)
        End If

        Do While Len(tRet)
            kNum = CStr(CDbl(Mid(tRet, 1, 2)))
            If kNum <> "0" Then
                tWord = tWord & " " & cWord3(kNum)
                kNum = CStr(CDbl("1" & strReplicate("0", Len(tRet) - 2) & "000"))
                tWord = tWord & " " & retWord(kNum)
            End If
            tRet = Mid(tRet, 3)

        Loop

        cWordG3 = tWord
        cWordG3 = cWordG3
    End Function

    ''' <summary>
    ''' Spells 0 to 999. A three-digit value gives its hundreds digit plus 'Hundred'; the other two
    ''' digits are read as one word up to 20, or as a tens word plus a units word. E.g. 305 gives
    ''' 'Three Hundred Five', 47 gives 'Forty Seven' and 0 gives an empty word. Negative input is
    ''' made positive first.
    ''' </summary>
    Function cWord3(ByVal Num As Decimal) As String
        Dim tRet As String = ""
        Dim tWord As String = ""
        Dim kNum As String = ""

        If Num < 0 Then Num = Num * -1
        tRet = CStr(Num)
        If Len(tRet) = 3 Then
            kNum = CStr(CDbl(Mid(tRet, 1, 1)))
            tWord = retWord(kNum) & " Hundred"
            tRet = Mid(tRet, 2, Len(tRet))
        End If

        If Len(tRet) <= 2 Then
            ' tRet is text compared with numbers, so it is converted numerically and '05' counts
            ' as 5.
            If tRet >= 0 And tRet <= 20 Then
                tWord = tWord & " " & retWord(CDbl(tRet))
            Else
                tWord = tWord & " " & retWord(CDbl(Mid(tRet, 1, 1) & "0")) & " " & retWord(CDbl(Mid(tRet, 2, 1)))
            End If

        End If
        tRet = CStr(Num)
        cWord3 = tWord
        cWord3 = cWord3
    End Function

    ''' <summary>
    ''' Looks the exact value up in a 32-row table of numbers and words, scanning in order. The
    ''' table holds 1 to 20, the tens to 90 and the place values Hundred, Thousand, Lakh and Crore;
    ''' 0 and any value not in the table give an empty string.
    ''' </summary>
    Function retWord(ByVal Num As Decimal) As String
        Dim tWord As String = ""
        Dim aWord(,) As Object
        Dim iCount As Integer
        ReDim aWord(31, 1)
        aWord(0, 0) = 0 : aWord(0, 1) = ""
        aWord(1, 0) = 1 : aWord(1, 1) = "One"
        aWord(2, 0) = 2 : aWord(2, 1) = "Two"
        aWord(3, 0) = 3 : aWord(3, 1) = "Three"
        aWord(4, 0) = 4 : aWord(4, 1) = "Four"
        aWord(5, 0) = 5 : aWord(5, 1) = "Five"
        aWord(6, 0) = 6 : aWord(6, 1) = "Six"
        aWord(7, 0) = 7 : aWord(7, 1) = "Seven"
        aWord(8, 0) = 8 : aWord(8, 1) = "Eight"
        aWord(9, 0) = 9 : aWord(9, 1) = "Nine"
        aWord(10, 0) = 10 : aWord(10, 1) = "Ten"
        aWord(11, 0) = 11 : aWord(11, 1) = "Eleven"
        aWord(12, 0) = 12 : aWord(12, 1) = "Twelve"
        aWord(13, 0) = 13 : aWord(13, 1) = "Thirteen"
        aWord(14, 0) = 14 : aWord(14, 1) = "Fourteen"
        aWord(15, 0) = 15 : aWord(15, 1) = "Fifteen"
        aWord(16, 0) = 16 : aWord(16, 1) = "Sixteen"
        aWord(17, 0) = 17 : aWord(17, 1) = "Seventeen"
        aWord(18, 0) = 18 : aWord(18, 1) = "Eighteen"
        aWord(19, 0) = 19 : aWord(19, 1) = "Nineteen"
        aWord(20, 0) = 20 : aWord(20, 1) = "Twenty"
        aWord(21, 0) = 30 : aWord(21, 1) = "Thirty"
        aWord(22, 0) = 40 : aWord(22, 1) = "Forty"
        aWord(23, 0) = 50 : aWord(23, 1) = "Fifty"
        aWord(24, 0) = 60 : aWord(24, 1) = "Sixty"
        aWord(25, 0) = 70 : aWord(25, 1) = "Seventy"
        aWord(26, 0) = 80 : aWord(26, 1) = "Eighty"
        aWord(27, 0) = 90 : aWord(27, 1) = "Ninety"
        aWord(28, 0) = 100 : aWord(28, 1) = "Hundred"
        aWord(29, 0) = 1000 : aWord(29, 1) = "Thousand"
        aWord(30, 0) = 100000 : aWord(30, 1) = "Lakh"
        aWord(31, 0) = 10000000 : aWord(31, 1) = "Crore"

        For iCount = 0 To UBound(aWord)
            If Num = aWord(iCount, 0) Then
                tWord = aWord(iCount, 1)
                Exit For
            End If
        Next

        retWord = tWord
        retWord = retWord
    End Function

    ''' <summary>
    ''' Breaks a count of seconds into days, hours, minutes and seconds, listing only the non-zero
    ''' parts from largest to smallest with commas; e.g. 86400 gives '1 day'. Zero or negative input
    ''' returns '0 seconds'. Fractions are dropped by Fix after that check, so 0.5 returns an empty
    ''' string.
    ''' </summary>
    Function SecondsToText(ByVal Seconds) As String
        Dim Days As Integer
        Dim Hours As Integer
        Dim Minutes As Integer
        Dim SecondsText As String = ""
        Try
            If Seconds <= 0 Or Not IsNumeric(Seconds) Then Return "0 seconds"
            Seconds = Fix(Seconds)
            If Seconds >= 86400 Then
                Days = Fix(Seconds / 86400)
            Else
                Days = 0
            End If
            ' Each step first subtracts what the larger units took. E.g. 3725 has no days; 3725 >=
            ' 3600 gives 1 hour, then 125 >= 60 gives 2 minutes, leaving 5 seconds.
            If Seconds - Days * 86400 >= 3600 Then
                Hours = Fix((Seconds - Days * 86400) / 3600)
            Else
                Hours = 0
            End If
            If Seconds - Hours * 3600 - Days * 86400 >= 60 Then
                Minutes = Fix((Seconds - Hours * 3600 - Days * 86400) / 60)
            Else
                Minutes = 0
            End If
            Seconds = Seconds - Minutes * 60 - Hours * 3600 - Days * 86400
            ' Parts are prepended, so the text is built from seconds upward, and a comma goes
            ' between a part and any text already after it; 3725 ends as '1 hour, 2 minutes, 5
            ' seconds'.
            If Seconds > 0 Then SecondsText = Seconds & " second" & AutoS(Seconds)
            If Minutes > 0 Then
                Dim PreComma As Boolean = (SecondsText <> "")
                Dim Result As String = Minutes & " minute" & AutoS(Minutes)
                If PreComma Then Result = Result & ", "
                SecondsText = Result & SecondsText
            End If
            If Hours > 0 Then
                Dim PreComma As Boolean = (SecondsText <> "")
                Dim Result As String = Hours & " hour" & AutoS(Hours)
                If PreComma Then Result = Result & ", "
                SecondsText = Result & SecondsText
            End If
            If Days > 0 Then
                Dim PreComma As Boolean = (SecondsText <> "")
                Dim Result As String = Days & " day" & AutoS(Days)
                If PreComma Then Result = Result & ", "
                SecondsText = Result & SecondsText
            End If
        Catch ex As Exception
            MsgBox("Error while changing seconds to text at SecondsToText(" & Seconds & ").Error:" & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return SecondsText
    End Function

    ''' <summary>
    ''' Returns the plural suffix: '' for exactly 1 and 's' for anything else, including 0.
    ''' </summary>
    Function AutoS(ByVal Number)
        If Number = 1 Then
            Return ""
        Else
            Return "s"
        End If
    End Function

    ''' <summary>
    ''' Reads an XML file into a new DataSet. On any failure, such as a missing file, the caller
    ''' gets a fresh DataSet with no tables rather than an exception.
    ''' </summary>
    Function ReadXMLToDT(ByVal sPath As String) As DataSet

        Dim ds As DataSet = New DataSet

        Try
            ds.ReadXml(sPath)

            Return ds
        Catch ex As Exception
            Dim dt As New DataSet
            Return dt
        End Try

    End Function

    ''' <summary>
    ''' Sends one message through a newly created Outlook application object. The body is plain text
    ''' unless gHTMLPath is non-empty, in which case it is set as HTML, and CCEmailId is placed in
    ''' BCC. It returns True once Send completes, or False after storing the error text in gErrMail;
    ''' when that text contains 80080005, the FormErrRecover dialog is shown modally before
    ''' returning.
    ''' </summary>
    <System.ComponentModel.Description("Set 'n' no of attachments file paths separated by comma")> _
    Public Function sendMAPImail(ByVal FromEmail As String, ByVal FromEmailName As String, ByVal sendToEmail As String, ByVal sendToName As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentFile As String = "", Optional ByVal CCEmailId As String = "") As Boolean

        Dim ol As Outlook._Application
        Dim omsg As Outlook._MailItem
        Dim oAttach As Outlook.Attachment
        Dim oAttachs As Outlook.Attachments
        Dim SplitAttachment As String
        Dim BodyLen As Integer
        Dim Attachments() As String
        Dim attachno As Integer

        Try
            ol = New Outlook.Application
            omsg = ol.CreateItem(Outlook.OlItemType.olMailItem)
            omsg.Subject = Subject

            If gHTMLPath = "" Then
                omsg.Body = Body
            Else
                omsg.HTMLBody = Body
            End If

            ' The sender is written as Name<address> with no space between the two parts.
            omsg.SentOnBehalfOfName = FromEmailName & "<" & FromEmail & ">"
            omsg.To = sendToEmail

            If CCEmailId <> "" Then
                omsg.BCC = CCEmailId
            End If

            ' The body length is taken after the body is set; one more than it is the position
            ' each attachment is added at, which places them after the body text.
            If gHTMLPath = "" Then
                BodyLen = omsg.Body.Length
            Else
                BodyLen = omsg.HTMLBody.Length
            End If
            oAttachs = omsg.Attachments
            ' Paths are split on commas, so a path containing a comma cannot be attached. Empty
            ' paths, such as from an empty AttachmentFile, are skipped.
            Attachments = Split(AttachmentFile, ",")
            For attachno = 0 To Attachments.Length - 1
                SplitAttachment = Attachments(attachno)
                If SplitAttachment = "" Then Continue For

                oAttach = oAttachs.Add(SplitAttachment, , BodyLen + 1, gFormName)
            Next attachno

            omsg.Send()
            ol = Nothing
            omsg = Nothing
            oAttach = Nothing
            oAttachs = Nothing

            Return True

        Catch ex As Exception
            ' Err.Description holds the message of the exception just caught.
            gErrMail = Err.Description
            If InStr(gErrMail, "80080005") > 0 Then
                FormErrRecover.ShowDialog()
            End If
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Sends one HTML message to SMTPServerString through System.Net.Mail, setting no credentials.
    ''' Newlines become &lt;br /&gt; because the body is always marked as HTML, so plain text keeps
    ''' its line breaks. Every non-empty comma-separated path is attached, and CCEmailID goes to
    ''' BCC. It returns True on success, or False with gErrMail set.
    ''' </summary>
    <System.ComponentModel.Description("Set n no of attachments file paths separated by comma")> _
    Public Function sendSMTPMAil(ByVal FromEmail As String, ByVal FromEmailName As String, ByVal sendToEmail As String, ByVal sendToName As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentFile As String = "", Optional ByVal SMTPServerString As String = "", Optional ByVal SMTPServerPort As String = "", Optional ByVal CCEmailID As String = "") As Boolean
        Dim smtpServer As SmtpClient
        Dim mFromA As System.Net.Mail.MailAddress
        Dim mToA As MailAddress
        Dim mMsg As MailMessage
        Dim mailAttachment As Attachment
        Dim SplitAttachment As String
        Dim Attachments() As String
        Dim attachno As Integer

        Try
            ' The host comes straight from the argument; an empty host is not rejected here but
            ' makes Send throw, which ends in False.
            smtpServer = New SmtpClient(SMTPServerString)
            mFromA = New MailAddress(FromEmail, FromEmailName)
            ' A malformed address makes MailAddress throw, which leads to False; sendToName
            ' becomes the display name.
            mToA = New MailAddress(sendToEmail, sendToName)
            mMsg = New MailMessage(mFromA, mToA)

            If CCEmailID <> "" Then
                ' Bcc.Add parses the text as an address list, so several comma-separated copy
                ' addresses are accepted.
                mMsg.Bcc.Add(CCEmailID)
            End If

            mMsg.Subject = Subject
            mMsg.IsBodyHtml = True
            mMsg.Body = Replace(Body, vbNewLine, "<br />")
            Attachments = Split(AttachmentFile, ",")
            For attachno = 0 To Attachments.Length - 1
                SplitAttachment = Attachments(attachno)
                ' Paths are used exactly as split, without trimming, so the separators must be
                ' bare commas.
                If SplitAttachment = "" Then Continue For

                mailAttachment = New Net.Mail.Attachment(SplitAttachment)
                mMsg.Attachments.Add(mailAttachment)
            Next attachno

            ' The message is handed to the given SMTP host, on the given port when there is one.
            smtpServer.DeliveryMethod = SmtpDeliveryMethod.Network
            ' The port text converts implicitly to Integer, so non-numeric text throws and the
            ' send returns False; with no port the client's default port 25 stays.
            If SMTPServerPort <> "" Then smtpServer.Port = SMTPServerPort
            smtpServer.Send(mMsg)

            Return True

        Catch ex As Exception
            ' The error text is also left in gErrMail, as the other senders do.
            gErrMail = Err.Description
            If InStr(gErrMail, "80080005") > 0 Then
                FormErrRecover.ShowDialog()
            End If
            Return False
        Finally
            ' Releases the attached files.
            If mMsg IsNot Nothing Then mMsg.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Sends an authenticated HTML message with SSL. The From address has no display name, and the
    ''' login comes from gUserName and gPwd, both trimmed. Every non-empty comma-separated path is
    ''' attached, as in the other senders. SMTPServerPort is assigned without an empty check, so it
    ''' must be numeric or the method ends in the Catch and returns False, with gErrMail set.
    ''' </summary>
    <System.ComponentModel.Description("Set n no of attachments file paths separated by comma")> _
    Public Function SendMailOneAttachment(ByVal FromEmail As String, ByVal FromEmailName As String, ByVal sendToEmail As String, ByVal sendToName As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentFile As String = "", Optional ByVal SMTPServerString As String = "", Optional ByVal SMTPServerPort As String = "", Optional ByVal CCEmailID As String = "") As Boolean
        Dim mMailMsg As New System.Net.Mail.MailMessage
        Dim mSmtpClient As New System.Net.Mail.SmtpClient
        ' The credential is built when the function starts, from gUserName and gPwd as they stand
        ' at that moment.
        Dim mUserIDPwd As New System.Net.NetworkCredential(Trim(gUserName), Trim(gPwd))
        Dim mailAttachment As Net.Mail.Attachment
        Dim SplitAttachment As String
        Dim Attachments() As String
        Dim attachno As Integer

        Try
            ' To.Add and Bcc.Add parse their text as address lists, so several comma-separated
            ' recipients are accepted here.
            mMailMsg.To.Add(sendToEmail)
            If CCEmailID <> "" Then
                mMailMsg.Bcc.Add(CCEmailID)
            End If
            mMailMsg.IsBodyHtml = True
            mMailMsg.From = New System.Net.Mail.MailAddress(FromEmail)
            mMailMsg.Body = Replace(Body, vbNewLine, "<br/>")
            mMailMsg.Subject = Subject

            Attachments = Split(AttachmentFile, ",")
            For attachno = 0 To Attachments.Length - 1
                SplitAttachment = Attachments(attachno)
                If SplitAttachment = "" Then Continue For

                mailAttachment = New Net.Mail.Attachment(SplitAttachment)
                mMailMsg.Attachments.Add(mailAttachment)
            Next attachno

            mSmtpClient.Host = SMTPServerString
            ' The port string converts implicitly to Integer; an empty or non-numeric value throws
            ' into the Catch.
            mSmtpClient.Port = SMTPServerPort
            mSmtpClient.Credentials = mUserIDPwd
            ' The login goes over an encrypted (STARTTLS) connection only.
            mSmtpClient.EnableSsl = True
            mSmtpClient.Send(mMailMsg)

            Return True
        Catch ex As Exception

            gErrMail = Err.Description
            If InStr(gErrMail, "80080005") > 0 Then
                FormErrRecover.ShowDialog()
            End If
            Return False
        Finally
            ' Releases the attached files.
            mMailMsg.Dispose()
        End Try

    End Function
End Module

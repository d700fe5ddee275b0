' Holds the shared state and helpers that turn a Crystal Reports template into one Form 16 PDF per
' employee and then mail the files. The public fields carry options, deductor details, signing
' flags and heading overrides between the application's forms. Load_Options fills gOptionsDt from
' the options XML, writing a default file when none exists. Get_AH fills gAlter_Heads, and
' GetOptions then copies both tables, plus row 0 of gSchemaTableDeductor, into the g-prefixed
' fields. GenerateForm16 (bound to the database and filtered by employee) or GenerateForm16_Turbo
' (bound to a DataSet) reads those fields to set the report's text and layout before exporting the
' shared report. The numtowords family spells amounts in rupee words for the declarations, and
' three senders (Outlook, plain SMTP, authenticated SMTP) deliver files, leaving any error text in
' gErrMail.
Imports System.Data
Imports System.Drawing.Drawing2D
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine


Module ModuleMain

#Region "DataBase"

    ''' <summary>
    ''' These application-relative paths are concatenated once, when the module is first touched,
    ''' from the executable's folder.
    ''' </summary>
    Public sTemplatePath As String = My.Application.Info.DirectoryPath & "\data\format\"
    Public sImageLocation As String = My.Application.Info.DirectoryPath & "\data\Logo\"
    Public gImageExt As String = "None"
    Public gStatus As String = ""
    Public gLogFilePath As String = My.Application.Info.DirectoryPath & "\data\Log Files\"
    Public WhichTableToImport As String
    Public isEditMode As Boolean = False
    Public IsConnectionAvbl As Boolean = False
    Public DataDirectory As String = "C:\Dallalin"
    Public RegFilePath As String = My.Application.Info.DirectoryPath & "\Dallalin.reg"
    Public FileNameStr As String = ""
    Public AYear As String = "2010-11"
    Public FYear As String = "2009-10"
    Public DeductorName As String = ""
    ''' <summary>
    ''' Built from the first four characters of AYear at module initialization, so later changes to
    ''' AYear do not alter this path.
    ''' </summary>
    Public DBPath As String = My.Application.Info.DirectoryPath & "\data\" & Left(AYear, 4) & "\"
    Public FileDataPath = ""
    ''' <summary>
    ''' Concatenated once at module initialization, so it captures FileDataPath as it was then
    ''' (empty). Assigning FileDataPath later does not change this string.
    ''' </summary>
    Public sConStr As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & FileDataPath & ";"
    Public gDallalinProductID As String = "LorrenexProd1"
    Public gIsRegister As Boolean = False
    ''' <summary>
    ''' GetOptions overwrites this and gSignedPath with the folders stored in the options row,
    ''' creating them if needed.
    ''' </summary>
    Public gUnsignedPath As String = "C:\Dallalin\Form16\" & FileNameStr & "\2009\Unsigned" 'Updating Later.
    Public gSignedPath As String = "C:\Dallalin\Form16\" & FileNameStr & "\2009\Signed" 'Updating Later.
    Public gWhichForm As String = "Browse"
    Public gSign As Boolean = False
    Public gAddPwd As Boolean = False
    Public gStartMailing As Boolean = False
    ''' <summary>
    ''' Holds the records a form has selected for processing.
    ''' </summary>
    Public gSelectedRecs As New DataTable

#End Region


    ''' <summary>
    ''' Both generators only modify and export this one shared document and never load it, so a
    ''' template has to be loaded into it before either is called. Text changes persist on it
    ''' between calls.
    ''' </summary>
    Public report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
    Public IsCancelled As Boolean = False
    Public gIsGenerateSalaryAnnx As Boolean = False
    Public gISgenerateForm12BA As Boolean = False
    Public gShowPreTDS As Boolean = True


    Public gLogfile As String = My.Application.Info.DirectoryPath & "\data\Form16Log.log"

    Public gIsMakeSysLive As Boolean = False
    Public gOtherProcess As Boolean = True
    Public gIs12BAHeadsChanged As Boolean = False

    ''' <summary>
    ''' Default location used when saving the report workbook.
    ''' </summary>
    Public gSaveReportLocation As String = My.Application.Info.DirectoryPath & "\data\ITReport.xls"
    Public gOptionsPath As String = My.Application.Info.DirectoryPath & "\data\format\Options.xml"
    Public gWhichCheck As String = ""
    Public gWchDedDetails As String = ""
    Public gPreEmplrIncome As String = ""
    Public gIsLogoAvbl As Boolean = False
    Public gEvtWriteAccess As Boolean = False
    Public gFileDataPath As String = ""
    Public gSEFPassword As String = "LorrenexProd1"
    Public gAlter_Heads_Path As String = My.Application.Info.DirectoryPath & "\data\format\Alter_Headings.xml"

    Public gOptionsFilePath As String = My.Application.Info.DirectoryPath & "\data\format\EmailOptions.xml"
    Public gIsbodyHtml As Boolean = False
    Public gIsFromOutLook As Boolean = False
    Public gIsFromSmtp As Boolean = False
    Public gDeductorName As String = ""
    Public gFormName As String = "Form16"
    ''' <summary>
    ''' Holds the table of rows waiting to be updated.
    ''' </summary>
    Public gUpdateTable As New DataTable
    Public gDallalinRegistrationForm As New Form
    Public gAllowSigning As Boolean = False
    Public gAllowMailing As Boolean = False
    ''' <summary>
    ''' Names the same file as gAlter_Heads_Path.
    ''' </summary>
    Public gAlterHeadingsXMLPath As String = sTemplatePath & "Alter_Headings.xml"
    ''' <summary>
    ''' Default value. Get_PIN_Details replaces it with a number read from the registry, or resets
    ''' it to 2000 on any failure.
    ''' </summary>
    Public gRegKeyVal As Integer = 2000
    Public gIsShowBranding As Boolean = True
    Public gIsShareData As Boolean = True
    Public gDS_Data As DataSet = Nothing 'TURBO
    ' Read by the e-mail control, which this part compiles from QuareVan's source.
    Public gIsRecordWise As Boolean = False
    Public gDeducteeDetails As DataTable
    Public gOptionsXMLPath As String = My.Application.Info.DirectoryPath & "\Options.xml"

    Public bEmp1 As Boolean = False
    Public bEmp2 As Boolean = False
    Public bEmp3 As Boolean = False
    Public bScanSubFolder As Boolean = False
    Public sAFileF1 As String = ""
    Public sAFileF2 As String = ""
    Public sAFileF3 As String = ""
    Public sAFileS1 As String = ""
    Public sAFileS2 As String = ""
    Public sAFileS3 As String = ""
    Public sExtn1 As String = ""
    Public sExtn2 As String = ""
    Public sExtn3 As String = ""
    Public sEmp1 As String = ""
    Public sEmp2 As String = ""
    Public sEmp3 As String = ""

#Region "Array"
    Public gDallalin_TDS_Deducted_Deposited_Details() As String
    Public gSoftwarePIN As String
    Public sSignedPath As String
    Public sUnsigned As String
    Public gAYFY As String
    Public gDBPwd As String
    Public gPwd As String

    Public gCertValidFrom As Date
    Public gCertValidTo As Date

    Public gOSName As String
    Public gCCEmailID As String
    Public gSelectCount As Integer
    Public gProgressrowCount As Long
    Public gAuthEmpCode As String
    Public gAuthSignatory As String
    Public gForm16HeaderText As String
    Public gForm16DecText As String
    Public gFrom12BAText As String
    Public gAnnexureText As String
    Public gDSCHolder As String
    Public gDSCIssuer As String
    Public gDSCSerialNo As String
    Public gDSCThumbPrint As String
    Public gTotalPages As String

    ''' <summary>
    ''' Row 0 supplies the responsible person's serial number, name, father, designation, the
    ''' deductor name and the Logo column. GetOptions and both generators index Rows(0), so the
    ''' table needs at least one row.
    ''' </summary>
    Public gSchemaTableDeductor As DataTable
    Public gDeductorString As String 'smallbusiness

    Public connection As CrystalDecisions.Shared.IConnectionInfo
    Public gAuthPersonFather As String
    Public gAuthPersonDesignation As String
    Public gTotalTDSTotalTaxPaidOnPerquisite As String
    ''' <summary>
    ''' Set by GetOptions from Covering_Page_Text and written to the covering-page text object by
    ''' both generators.
    ''' </summary>
    Public gCoveringPageText As String
    Public gForm16Note As String
    Public gForm12BANote As String
    Public gPageFooterName As String
    Public gPDFName As String
    Public gPreTDSDec As String
    Public gPreEmplrTDS As String
    Public gTDSFrmPreEmplrTitle As String
    Public gHPTitle As String
    Public gOtherSrcIncome1 As String
    Public gOtherSrcIncome2 As String
    Public gOtherSrcIncome3 As String
    Public gErrMail As String
    Public gTAN As String
    ''' <summary>
    ''' Rows carry Custom_Heading, Which_Table and Sub_Title. Sub_Title must name a text object in
    ''' report section 8.
    ''' </summary>
    Public g12BAHeads As DataTable
    Public gLogoHeight As String
    Public gLogoWidth As String
    Public ThisComputerID As String
    ''' <summary>
    ''' Holds the single Options row read by Load_Options. Every reader uses Rows(0).
    ''' </summary>
    Public gOptionsDt As DataTable
    Public gdtDeductor As DataTable
    Public gInputData As DataTable
    ''' <summary>
    ''' Rows pair a Table_Column key with a Custom_Heading. GetOptions maps five known keys onto the
    ''' heading fields.
    ''' </summary>
    Public gAlter_Heads As DataTable
    Public gFromEmailAddress As String
    Public gToEmailAddress As String
    Public gSubject As String
    Public gBody As String
    Public gAttachmentFilePath As String
    Public gRegisterForm As Form
    Public gFromEmailName As String
    Public gFileName As String
    Public gdtEmail As DataTable
    Public gHTMLPath As String
    Public gUserName As String
    Public g80GCertTitle As String
    Public g80GCertDesc As String
    Public sFolderPath As String


#End Region

    ''' <summary>
    ''' GetTempFileName creates an empty temp file and returns its path. Appending ".txt" gives a
    ''' second path, which is the one the Turbo generator appends errors to. It is computed once, so
    ''' every error in a run goes to the same file.
    ''' </summary>
    Public gTempFile As String = My.Computer.FileSystem.GetTempFileName & ".txt"

    ''' <summary>
    ''' True inserts " son " and False inserts " daughter " between the signatory and the father's
    ''' name in both declarations.
    ''' </summary>
    Public SonSigner As Boolean = True
    Public PDFAttach As String = ""
    Public SignerSonDaughter As String = " son "

    ''' <summary>
    ''' Prints one employee's Form 16 from the database-bound report. It verifies the database,
    ''' restricts the records to EmpCode, adjusts layout and text from the global options, and
    ''' exports a PDF to sPdfPath. It returns "" on success or the exception message otherwise. A
    ''' failed verification only shows a message, and the export is still attempted. It needs
    ''' gOptionsDt and gSchemaTableDeductor to each have a row, and
    ''' gTotalTDSTotalTaxPaidOnPerquisite to be numeric for CDec. Otherwise it lands in the second
    ''' Catch with no PDF written.
    ''' </summary>
    Public Function GenerateForm16(ByVal EmpCode As String, ByVal sPdfPath As String) As String

        Dim ErrMsg As String = ""

        Dim i As Integer
        i = 0

        Try
            ' VerifyDatabase checks the report's tables against the current connection. Its
            ' failure is reported but does not stop the run.
            report.VerifyDatabase()
        Catch ex As Exception
            MsgBox("Error while verifying the database. Connection: " & gFileDataPath & vbCrLf & "Error: " & ex.ToString, vbInformation + vbOKOnly)
        End Try

        Try
            ' Single quotes are doubled so the code stays one Crystal string literal. For example,
            ' EmpCode A'1 becomes {F16.Employee_Serial_Number}='A''1'.
            report.RecordSelectionFormula = "{F16.Employee_Serial_Number}='" & Replace(EmpCode, "'", "''") & "'"

            Dim TextObj As CrystalDecisions.CrystalReports.Engine.TextObject

            ' Report objects are looked up by name within numbered sections. If the template lacks
            ' a name, the lookup throws and the function returns that error without exporting.
            Dim LogoBox As CrystalDecisions.CrystalReports.Engine.BoxObject = report.ReportDefinition.Sections(1).ReportObjects("Box6")
            Dim NODSE_4 As CrystalDecisions.CrystalReports.Engine.FieldObject
            NODSE_4 = report.ReportDefinition.Sections(1).ReportObjects("NameofDeductorSellerEmployer4")

            ' Without a logo, the deductor name spans nearly the full width and is centred. With a
            ' logo, it is narrowed, right-aligned and pushed right, and the logo box moves with
            ' it.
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

            ' Val reads the leading number of the stored text, so the logo is resized and placed
            ' at a fixed top-left position only when that number is exactly 1210. Width and height
            ' are both taken from gLogoWidth. Any other height, including an empty one (Val gives
            ' 0), leaves the template's logo untouched.
            If Val(gLogoHeight) = 1210 Then
                Dim objLogo As CrystalDecisions.CrystalReports.Engine.BlobFieldObject = report.ReportDefinition.Sections(1).ReportObjects("Logo1")
                objLogo.Width = Val(gLogoWidth)
                objLogo.Height = Val(gLogoWidth)
                objLogo.Top = 444
                objLogo.Left = 145
            End If

            ' Hides the branding box when branding is switched off. Otherwise the template
            ' decides.
            If gIsShowBranding = False Then
                Dim objbranding As CrystalDecisions.CrystalReports.Engine.BoxObject = report.ReportDefinition.Sections(1).ReportObjects("Box8")
                objbranding.ObjectFormat.EnableSuppress = True
            End If

            ' The four branches cover every combination of registration and signing. Only the
            ' registered-and-signed case keeps the template's colour; the registered-and-unsigned
            ' case clears the text.
            If gIsRegister = False And gSign = True Then

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                TextObj.Text = "Unregistered Version | Digitally Signed"
                TextObj.Color = Drawing.Color.Red

            ElseIf gIsRegister = True And gSign = True Then

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                TextObj.Text = "Digitally Signed"

            ElseIf gIsRegister = True And gSign = False Then

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                TextObj.Text = ""
                TextObj.Color = Drawing.Color.Red

            ElseIf gIsRegister = False And gSign = False Then

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                TextObj.Text = "Unregistered Version"
                TextObj.Color = Drawing.Color.Red

            End If

            ' The assessment year appears in two separate text objects, and both get AYear.
            TextObj = report.ReportDefinition.Sections(25).ReportObjects("F16AssessYear")
            TextObj.Text = AYear

            TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text12")
            TextObj.Text = AYear

            ' Signer name, issuer and serial number are printed only for signed output. For
            ' unsigned runs the template's text stays.
            If gSign = True Then
                TextObj = report.ReportDefinition.Sections(25).ReportObjects("txtSigner")
                TextObj.Text = Trim(UCase(gDSCHolder))

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("DSCIssuedBy")
                TextObj.Text = Trim(UCase(gDSCIssuer))

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("DSCSerialNo")
                TextObj.Text = gDSCSerialNo
            End If

            ' Fills the donation subreport's subject and body only when the options row enables
            ' the certificate.
            If gOptionsDt.Rows(0)("Is80Cert") = True Then

                TextObj = report.Subreports("Donation").ReportDefinition.Sections(2).ReportObjects("txt80GSub")
                TextObj.Text = gOptionsDt.Rows(0)("Cert80GSubject").ToString


                TextObj = report.Subreports("Donation").ReportDefinition.Sections(2).ReportObjects("txt80GBody")
                TextObj.Text = gOptionsDt.Rows(0)("Cert80GBody").ToString
            End If
            'Number Of Pages in PDF.
            TextObj = report.ReportDefinition.Sections(25).ReportObjects("NoofPages")

            ' The count is 3 base pages plus one for each optional part: both parts give 5, either
            ' one gives 4, and neither gives 3.
            If gIsGenerateSalaryAnnx = True And gISgenerateForm12BA = True Then
                TextObj.Text = "5"
            ElseIf gIsGenerateSalaryAnnx = False And gISgenerateForm12BA = True Then
                TextObj.Text = "4"
            ElseIf gIsGenerateSalaryAnnx = True And gISgenerateForm12BA = False Then
                TextObj.Text = "4"
            ElseIf gIsGenerateSalaryAnnx = False And gISgenerateForm12BA = False Then
                TextObj.Text = "3"
            End If

            ' The Form 16 declaration is assembled from the signatory fields, the header text, the
            ' total in figures and words, and the declaration text.
            TextObj = report.ReportDefinition.Sections(7).ReportObjects("Form16DecText")

            ' Val of an empty or non-numeric string is 0, so a blank previous-employer TDS drops
            ' the extra sentence even when gShowPreTDS is on.
            If gShowPreTDS = True And Not Val(gPreEmplrTDS) = 0 Then
                ' With no previous-employer income, only the TDS sentence is added. Otherwise
                ' CDec(gPreEmplrIncome) must succeed, or the Catch is taken.
                If gPreEmplrIncome = "" Then
                    ' Amounts in words come from numtowords and are upper-cased. For example, 1500
                    ' gives RUPEES ONE THOUSAND FIVE HUNDRED ONLY, apart from extra spaces.
                    TextObj.Text = "I, " & Trim(UCase(gAuthSignatory)) & IIf(SonSigner = True, " son ", " daughter ") & " of " & Trim(UCase(gAuthPersonFather)) & ", working in the capacity of " & UCase(Trim(gAuthPersonDesignation)) & ", " & gForm16HeaderText & " Rs. " & gTotalTDSTotalTaxPaidOnPerquisite & " (" & UCase(numtowords(CDec(gTotalTDSTotalTaxPaidOnPerquisite))) & ") " & gForm16DecText & "Further, a sum of Rs." & gPreEmplrTDS & " (" & UCase(numtowords(Val(gPreEmplrTDS))) & ") has been deducted by the previous employer and is based on the declaration given by the employee. "
                Else
                    TextObj.Text = "I, " & Trim(UCase(gAuthSignatory)) & IIf(SonSigner = True, " son ", " daughter ") & " of " & Trim(UCase(gAuthPersonFather)) & ", working in the capacity of " & UCase(Trim(gAuthPersonDesignation)) & ", " & gForm16HeaderText & " Rs. " & gTotalTDSTotalTaxPaidOnPerquisite & " (" & UCase(numtowords(CDec(gTotalTDSTotalTaxPaidOnPerquisite))) & ") " & gForm16DecText & "Further, a sum of Rs." & gPreEmplrIncome & " (" & UCase(numtowords(CDec(gPreEmplrIncome))) & ") was the previous employment Income and sum of Rs." & gPreEmplrTDS & " (" & UCase(numtowords(Val(gPreEmplrTDS))) & ") has been deducted by the previous employer and is based on the declaration given by the employee. " & vbCrLf
                End If
            Else
                TextObj.Text = "I, " & Trim(UCase(gAuthSignatory)) & IIf(SonSigner = True, " son ", " daughter ") & " of " & Trim(UCase(gAuthPersonFather)) & ", working in the capacity of " & UCase(Trim(gAuthPersonDesignation)) & ", " & gForm16HeaderText & " Rs. " & gTotalTDSTotalTaxPaidOnPerquisite & " (" & UCase(numtowords(CDec(gTotalTDSTotalTaxPaidOnPerquisite))) & ") " & gForm16DecText
            End If


            ' The Form 12BA declaration reads designation and deductor name straight from row 0 of
            ' gSchemaTableDeductor rather than from gAuthPersonDesignation, although both come
            ' from the same column.
            TextObj = report.ReportDefinition.Sections(7).ReportObjects("Form12BAText1")
            TextObj.Text = "I, " & Trim(UCase(gAuthSignatory)) & IIf(SonSigner = True, " son ", " daughter ") & " of " & Trim(UCase(gAuthPersonFather)) & " working as " & UCase(Trim(gSchemaTableDeductor.Rows(0)("ResponsibleDesignationofthePerson").ToString)) & " do hereby declare on behalf of " & UCase(gSchemaTableDeductor.Rows(0)("NameofDeductorSellerEmployer").ToString) & gFrom12BAText

            TextObj = report.ReportDefinition.Sections(7).ReportObjects("txtmyITreturnText")
            TextObj.Text = gCoveringPageText

            TextObj = report.ReportDefinition.Sections(7).ReportObjects("txtEmplrName")
            ' Unregistered copies get a suffix on the footer name. For example, DALLALIN becomes
            ' DALLALIN | Unregistered Version.
            TextObj.Text = Trim(gPageFooterName) & IIf(gIsRegister = False, " | Unregistered Version", "")


            ' The portal prompt replaces this text object only for unsigned output. Signed output
            ' keeps the template text.
            If gSign = False Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("Text204")
                TextObj.Text = "Log on to efile-portal.example to file your Income-tax return"
            End If

            ' Each custom heading overrides its label only when set. For example, gHPTitle Rent
            ' gives (a) Income under the Head 'Rent'). An empty value leaves the template's label.
            If Not gTDSFrmPreEmplrTitle = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("LabelPEMP")
                TextObj.Text = Trim(gTDSFrmPreEmplrTitle)
            End If

            If Not gHPTitle = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("HP")
                TextObj.Text = "(a) Income under the Head '" & Trim(gHPTitle) & "')"
            End If

            If Not gOtherSrcIncome1 = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("OSI1")
                TextObj.Text = "(b) Income under the Head '" & Trim(gOtherSrcIncome1) & "')"
            End If

            If Not gOtherSrcIncome2 = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("OSI2")
                TextObj.Text = "(c) Income under the Head '" & Trim(gOtherSrcIncome2) & "')"
            End If

            If Not gOtherSrcIncome3 = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("OSI3")
                TextObj.Text = "(d) Income under the Head '" & Trim(gOtherSrcIncome3) & "')"
            End If

            ' The two note objects are always overwritten, so an empty note blanks them.
            TextObj = report.ReportDefinition.Sections(1).ReportObjects("Form16Note")
            TextObj.Text = gForm16Note

            TextObj = report.ReportDefinition.Sections(4).ReportObjects("Form12BA")
            TextObj.Text = gForm12BANote

            ' Each row whose Which_Table is 12BA and whose Custom_Heading is not empty renames the
            ' section-8 text object named by Sub_Title. A Sub_Title that matches no object throws
            ' and stops the export.
            If gIs12BAHeadsChanged = True Then
                'Changing heading 12BA Report
                For i = 0 To g12BAHeads.Rows.Count - 1
                    If Not g12BAHeads.Rows(i)("Custom_Heading").ToString = "" And g12BAHeads.Rows(i)("Which_Table").ToString = "12BA" Then
                        TextObj = report.ReportDefinition.Sections(8).ReportObjects(g12BAHeads.Rows(i)("Sub_Title").ToString)
                        TextObj.Text = g12BAHeads.Rows(i)("Custom_Heading").ToString
                    End If
                Next
            End If

            ' Writes the PDF. An existing file at sPdfPath is replaced by the export.
            report.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, sPdfPath)

        Catch ex As Exception
            ' A non-empty return tells the caller that no PDF was produced for this employee.
            ErrMsg = ex.Message
            MsgBox("Error while exporting report to PDF. Error: " & ex.ToString, vbCritical + vbOKOnly)
        End Try


        Return ErrMsg

    End Function


    ''' <summary>
    ''' Does the same layout and text work as GenerateForm16, but binds the report to DS_Dts instead
    ''' of checking the database. No record selection formula is set, so the PDF shows whatever rows
    ''' the DataSet holds. It does not set the Form 16 declaration or the portal prompt, which keep
    ''' whatever text the loaded report already has. On failure it logs to gTempFile and opens that
    ''' file.
    ''' </summary>
    Public Function GenerateForm16_Turbo(ByVal DS_Dts As DataSet, ByVal sPdfPath As String) As String

        Dim ErrMsg As String = ""

        Dim i As Integer
        i = 0

        Try
            ' SetDataSource replaces the report's data with the given tables. A failure here is
            ' only shown, and the export still runs.
            report.SetDataSource(DS_Dts)
        Catch ex As Exception
            MsgBox("Error while verifying the database. Connection: " & gFileDataPath & vbCrLf & "Error: " & ex.ToString, vbInformation + vbOKOnly)
        End Try

        Try
            Dim TextObj As CrystalDecisions.CrystalReports.Engine.TextObject

            Dim LogoBox As CrystalDecisions.CrystalReports.Engine.BoxObject = report.ReportDefinition.Sections(1).ReportObjects("Box6")
            Dim NODSE_4 As CrystalDecisions.CrystalReports.Engine.FieldObject
            NODSE_4 = report.ReportDefinition.Sections(1).ReportObjects("NameofDeductorSellerEmployer4")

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

            ' Same rule as in GenerateForm16: the logo is resized and repositioned only when the
            ' stored height reads as exactly 1210.
            If Val(gLogoHeight) = 1210 Then
                Dim objLogo As CrystalDecisions.CrystalReports.Engine.BlobFieldObject = report.ReportDefinition.Sections(1).ReportObjects("Logo1")
                objLogo.Width = Val(gLogoWidth)
                objLogo.Height = Val(gLogoWidth)
                objLogo.Top = 444
                objLogo.Left = 145
            End If

            If gIsShowBranding = False Then
                Dim objbranding As CrystalDecisions.CrystalReports.Engine.BoxObject = report.ReportDefinition.Sections(1).ReportObjects("Box8")
                objbranding.ObjectFormat.EnableSuppress = True
            End If


            If gIsRegister = False And gSign = True Then

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                TextObj.Text = "Unregistered Version | Digitally Signed"
                TextObj.Color = Drawing.Color.Red

            ElseIf gIsRegister = True And gSign = True Then

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                TextObj.Text = "Digitally Signed"

            ElseIf gIsRegister = True And gSign = False Then

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                TextObj.Text = ""
                TextObj.Color = Drawing.Color.Red

            ElseIf gIsRegister = False And gSign = False Then

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text73")
                TextObj.Text = "Unregistered Version"
                TextObj.Color = Drawing.Color.Red

            End If

            TextObj = report.ReportDefinition.Sections(25).ReportObjects("F16AssessYear")
            TextObj.Text = AYear

            TextObj = report.ReportDefinition.Sections(25).ReportObjects("Text12")
            TextObj.Text = AYear

            If gSign = True Then

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("txtSigner")
                TextObj.Text = Trim(UCase(gDSCHolder))

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("DSCIssuedBy")
                TextObj.Text = Trim(UCase(gDSCIssuer))

                TextObj = report.ReportDefinition.Sections(25).ReportObjects("DSCSerialNo")
                TextObj.Text = gDSCSerialNo
            End If

            If gOptionsDt.Rows(0)("Is80Cert") = True Then

                TextObj = report.Subreports("Donation").ReportDefinition.Sections(2).ReportObjects("txt80GSub")
                TextObj.Text = gOptionsDt.Rows(0)("Cert80GSubject").ToString


                TextObj = report.Subreports("Donation").ReportDefinition.Sections(2).ReportObjects("txt80GBody")
                TextObj.Text = gOptionsDt.Rows(0)("Cert80GBody").ToString
            End If
            'Number Of Pages in PDF.
            TextObj = report.ReportDefinition.Sections(25).ReportObjects("NoofPages")

            ' The page count follows the same 3, 4, 4, 5 pattern as in GenerateForm16.
            If gIsGenerateSalaryAnnx = True And gISgenerateForm12BA = True Then
                TextObj.Text = "5"
            ElseIf gIsGenerateSalaryAnnx = False And gISgenerateForm12BA = True Then
                TextObj.Text = "4"
            ElseIf gIsGenerateSalaryAnnx = True And gISgenerateForm12BA = False Then
                TextObj.Text = "4"
            ElseIf gIsGenerateSalaryAnnx = False And gISgenerateForm12BA = False Then
                TextObj.Text = "3"
            End If

            TextObj = report.ReportDefinition.Sections(7).ReportObjects("Form12BAText1")
            TextObj.Text = "I, " & Trim(UCase(gAuthSignatory)) & IIf(SonSigner = True, " son ", " daughter ") & " of " & Trim(UCase(gAuthPersonFather)) & " working as " & UCase(Trim(gSchemaTableDeductor.Rows(0)("ResponsibleDesignationofthePerson").ToString)) & " do hereby declare on behalf of " & UCase(gSchemaTableDeductor.Rows(0)("NameofDeductorSellerEmployer").ToString) & gFrom12BAText

            TextObj = report.ReportDefinition.Sections(7).ReportObjects("txtmyITreturnText")
            TextObj.Text = gCoveringPageText

            TextObj = report.ReportDefinition.Sections(7).ReportObjects("txtEmplrName")
            TextObj.Text = Trim(gPageFooterName) & IIf(gIsRegister = False, " | Unregistered Version", "")

            If Not gTDSFrmPreEmplrTitle = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("LabelPEMP")
                TextObj.Text = Trim(gTDSFrmPreEmplrTitle)
            End If

            If Not gHPTitle = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("HP")
                TextObj.Text = "(a) Income under the Head '" & Trim(gHPTitle) & "')"
            End If

            If Not gOtherSrcIncome1 = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("OSI1")
                TextObj.Text = "(b) Income under the Head '" & Trim(gOtherSrcIncome1) & "')"
            End If

            If Not gOtherSrcIncome2 = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("OSI2")
                TextObj.Text = "(c) Income under the Head '" & Trim(gOtherSrcIncome2) & "')"
            End If

            If Not gOtherSrcIncome3 = "" Then
                TextObj = report.ReportDefinition.Sections(7).ReportObjects("OSI3")
                TextObj.Text = "(d) Income under the Head '" & Trim(gOtherSrcIncome3) & "')"
            End If

            TextObj = report.ReportDefinition.Sections(1).ReportObjects("Form16Note")
            TextObj.Text = gForm16Note

            TextObj = report.ReportDefinition.Sections(4).ReportObjects("Form12BA")
            TextObj.Text = gForm12BANote

            If gIs12BAHeadsChanged = True Then
                'Changing heading 12BA Report
                For i = 0 To g12BAHeads.Rows.Count - 1
                    If Not g12BAHeads.Rows(i)("Custom_Heading").ToString = "" And g12BAHeads.Rows(i)("Which_Table").ToString = "12BA" Then
                        TextObj = report.ReportDefinition.Sections(8).ReportObjects(g12BAHeads.Rows(i)("Sub_Title").ToString)
                        TextObj.Text = g12BAHeads.Rows(i)("Custom_Heading").ToString
                    End If
                Next
            End If

            report.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, sPdfPath)

            ' Success returns "" from inside the Try, so the code after the Catch runs only on
            ' error.
            Return ""

        Catch ex As Exception
            ErrMsg = ex.Message
            ' Appends a timestamped entry to the temp text file, so repeated failures within one
            ' run accumulate in it.
            My.Computer.FileSystem.WriteAllText(gTempFile, "Error while exporting report to PDF at " & Now() & ". Error: " & ex.Message & vbCrLf & "Attempting Recovery..." & vbCrLf & vbCrLf, True)

            ' Opens the log with the program associated with .txt files, so the user sees the
            ' error immediately. The jump below only reaches the shared Return.
            Process.Start(gTempFile)
            GoTo SendToir
        End Try

SendToir:
        Return ErrMsg

    End Function

    ''' <summary>
    ''' Aim: CreatemyITreturnLink
    ''' </summary>
    ''' <param name="EmpCode"></param>
    ''' <param name="sMTRPart"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CreatemyITreturnLink(ByVal EmpCode As String, _
                    ByVal sMTRPart As String, Optional ByRef sLink As String = "") As Boolean
        ' Builds the efiling link for one employee and hands it back through sLink.
        Dim sMTR As String

        Try
            ' The payload is sMTRPart, gDeductorString and AYear, followed by ^. ASCII encoding
            ' turns any non-ASCII character into ? before Base64. The link is handed back in
            ' sLink, and the function returns True whenever no exception occurs.
            sMTR = sMTRPart & gDeductorString & AYear & "^"

            ' This array is replaced by the one GetBytes returns, so its declared size has no
            ' effect.
            Dim data(Len(sMTR)) As Byte
            Dim Base64Str As String
            data = Text.Encoding.ASCII.GetBytes(sMTR)
            ' The query string carries the trimmed TAN as RID and the Base64 payload as Input.
            Base64Str = "?RID=" & Trim(gTAN) & "&Input=" & Convert.ToBase64String(data)
            sLink = "http://www.efile-portal.example/Default.aspx" & Base64Str
            Return True
        Catch ex As Exception
            ' On failure sLink keeps whatever the caller passed in, and False is returned.
            MsgBox("Error While Creating Link CreatemyITreturnLink() For Employee ='" & EmpCode & "' Error:" & ex.Message, vbCritical + vbOKOnly)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies settings from row 0 of gOptionsDt and gSchemaTableDeductor into the global fields,
    ''' makes sure both PDF folders exist, and maps the alternate headings. Load_Options and Get_AH
    ''' must run first, since gOptionsDt and gAlter_Heads are used directly. Any exception shows a
    ''' message and returns False, leaving the fields set up to the failing step.
    ''' </summary>
    Function GetOptions() As Boolean
        Dim OptionsDt As DataTable = Nothing

        Try
            OptionsDt = gOptionsDt


            ' An empty deductor table only produces a warning here. The later Rows(0) reads then
            ' throw, and the function ends in its Catch.
            If gSchemaTableDeductor.Rows.Count > 0 Then

            Else
                MsgBox("Unable to create Form16 'Deductor Details' not available", vbOKOnly + vbCritical)
            End If

            ' CreateDirectory also makes any missing parent folders, so a deep configured path
            ' works on first use.
            gSignedPath = OptionsDt.Rows(0)("SignedPDFPath").ToString
            If My.Computer.FileSystem.DirectoryExists(gSignedPath) = False Then
                ' Directory does not exist. Create it here.
                My.Computer.FileSystem.CreateDirectory(gSignedPath)

            End If

            gUnsignedPath = OptionsDt.Rows(0)("UnsignedPDFPath").ToString
            If My.Computer.FileSystem.DirectoryExists(gUnsignedPath) = False Then
                ' Directory does not exist. Create it here.
                My.Computer.FileSystem.CreateDirectory(gUnsignedPath)

            End If

            If OptionsDt Is Nothing Then

            Else
                ' These assignments convert the row values directly. A DBNull or non-boolean value
                ' in a flag column throws and ends the method in the Catch.
                gSign = OptionsDt.Rows(0)("IsSign")
                gAddPwd = OptionsDt.Rows(0)("IsAddPwd")
                gPwd = OptionsDt.Rows(0)("Pwd").ToString
                gIsGenerateSalaryAnnx = OptionsDt.Rows(0)("IsSalaryAnnx")
                gISgenerateForm12BA = OptionsDt.Rows(0)("IsForm12BA")
                gAuthEmpCode = gSchemaTableDeductor.Rows(0)("ResponsibleSerialNo").ToString
                gAuthSignatory = gSchemaTableDeductor.Rows(0)("ResponsibleNameofthePerson").ToString
                gAuthPersonFather = gSchemaTableDeductor.Rows(0)("ResponsibleFather").ToString
                gAuthPersonDesignation = gSchemaTableDeductor.Rows(0)("ResponsibleDesignationofthePerson").ToString

                gForm16HeaderText = OptionsDt.Rows(0)("Form16TextHeader").ToString
                gForm16DecText = OptionsDt.Rows(0)("Form16Text").ToString
                gFrom12BAText = OptionsDt.Rows(0)("Form_12BA_Text").ToString
                gCoveringPageText = OptionsDt.Rows(0)("Covering_Page_Text").ToString
                gForm16Note = OptionsDt.Rows(0)("Form16_Note").ToString
                gForm12BANote = OptionsDt.Rows(0)("Form12BA_Note").ToString
                gPageFooterName = OptionsDt.Rows(0)("PageFooterName").ToString
                gPDFName = OptionsDt.Rows(0)("PdfName").ToString
                ' CBool on the text accepts "true" or "True" as written in the XML. An empty value
                ' throws.
                gShowPreTDS = (CBool(OptionsDt.Rows(0)("IsShowTDSDeclaration").ToString))
                gPreTDSDec = (OptionsDt.Rows(0)("TDSDeclaration"))
                gIs12BAHeadsChanged = (OptionsDt.Rows(0)("Is12BAHeadsChanged"))
                ' Logo sizes stay strings here. The generators apply Val when they use them, so a
                ' missing value becomes 0.
                gLogoHeight = OptionsDt.Rows(0)("LogoHeight").ToString
                gLogoWidth = OptionsDt.Rows(0)("Logowidth").ToString

                ' A logo counts as available whenever the deductor's Logo column holds any value.
                If IsDBNull(gSchemaTableDeductor.Rows(0)("Logo")) Then
                    gIsLogoAvbl = False
                Else
                    gIsLogoAvbl = True
                End If

            End If

            ' ReadXml adds rows to whatever gAlter_Heads already holds. When a key repeats, the
            ' loop below keeps the last heading it meets.
            gAlter_Heads.ReadXml(gAlter_Heads_Path)
            'Changing heading in Schedule1 Report.


            For i As Integer = 0 To gAlter_Heads.Rows.Count - 1

                ' Keys must match exactly. Unknown keys are ignored, and fields whose key is
                ' absent keep their earlier value instead of being cleared.
                If gAlter_Heads.Rows(i)("Table_Column").ToString = "TDS from Previous Employer" Then
                    gTDSFrmPreEmplrTitle = gAlter_Heads.Rows(i)("Custom_Heading").ToString

                ElseIf gAlter_Heads.Rows(i)("Table_Column").ToString = "House Income" Then
                    gHPTitle = gAlter_Heads.Rows(i)("Custom_Heading").ToString

                ElseIf gAlter_Heads.Rows(i)("Table_Column").ToString = "Other Source Income1" Then
                    gOtherSrcIncome1 = gAlter_Heads.Rows(i)("Custom_Heading").ToString

                ElseIf gAlter_Heads.Rows(i)("Table_Column").ToString = "Other Source Income2" Then
                    gOtherSrcIncome2 = gAlter_Heads.Rows(i)("Custom_Heading").ToString

                ElseIf gAlter_Heads.Rows(i)("Table_Column").ToString = "Other Source Income3" Then
                    gOtherSrcIncome3 = gAlter_Heads.Rows(i)("Custom_Heading").ToString

                End If

            Next


            Return True
        Catch ex As Exception
            MsgBox("Error at GetOptions(). Error: " & ex.Message, vbCritical + vbOKOnly)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Removes the nine characters Windows forbids in file names, so a PDF name built from data can
    ''' be written. For example, Name/1:2 becomes Name12. Other characters, including spaces, are
    ''' kept.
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
            MsgBox("Error at ReplaceCharsinFilename(). Error: " & ex.Message, vbCritical + vbOKOnly)
        End Try

        Return lPdfFileName

    End Function


    ''' <summary>
    ''' Loads the options file into gOptionsDt. When the file is missing, it first writes one with
    ''' an inline schema and a single row of defaults. It returns "" on success or the exception
    ''' text, so callers test for an empty result.
    ''' </summary>
    Function Load_Options() As String
        Dim sStr As String


        Dim Options As New DataSet
        Try

            ' The default file is written only when none exists. An existing file is never merged
            ' with these defaults, so columns added to the schema later are absent from older
            ' files.
            If File.Exists(gOptionsPath) = False Then
                ' Put Your Default Options XML Code here then again read the Schema
                '"CC_EmailID" Is Removed.

                sStr = "<?xml version=""1.0"" standalone=""yes""?>" & _
                     "<NewDataSet>" & _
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

                ' The literal is built in three statements. This one continues the schema with the
                ' remaining path, note, logo and certificate columns.
                sStr = sStr & "                <xs:maxLength value=""255"" />" & _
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
                                    "          <xs:element name=""Cert80GSubject"" type=""xs:string"" minOccurs=""0"" msdata:Ordinal=""42"" />" & _
                                    "          <xs:element name=""IsShareData"" type=""xs:boolean"" msdata:Ordinal=""43"" />" & _
                                    "          <xs:element name=""IsShowSYDETROBrand"" type=""xs:boolean"" msdata:Ordinal=""44"" />"

                ' The default row omits the logo size columns, so they read as DBNull. GetOptions
                ' turns them into empty strings, and the generators' Val check then leaves the
                ' logo unchanged. DeductorName is inserted into both default PDF paths as it
                ' stands when this runs.
                sStr = sStr & "        </xs:sequence>" & _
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
            "    <UnsignedPDFPath>C:/Dallalin/Form16/" & Left(AYear, 4) & "/" & DeductorName & "/Unsigned</UnsignedPDFPath>" & _
            "    <SignedPDFPath>C:/Dallalin/Form16/" & Left(AYear, 4) & "/" & DeductorName & "/Signed</SignedPDFPath>" & _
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
            "    <Covering_Page_Text>You can click the link below, to electronically file your Income -tax return.The link would transfer your Form Data to the e-filing website of Dallalin (www.efile-portal.example).On the website you can enter additional details of your Income and file your return electronically as per the provisions of the Income-Tax Department.</Covering_Page_Text>" & _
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
            "    <IsShareData>true</IsShareData>" & _
            "    <IsShowSYDETROBrand>true</IsShowSYDETROBrand>" & _
            "  </Options>" & _
            "</NewDataSet>"

                ' Because the file did not exist, append mode simply creates it with this content.
                My.Computer.FileSystem.WriteAllText(gOptionsPath, sStr, True)
            End If

            Options.ReadXml(gOptionsPath)

            ' If the XML lacks an Options table, Item returns Nothing. Later reads of
            ' gOptionsDt.Rows then fail.
            gOptionsDt = Options.Tables.Item("Options")

            ' Cleared so the caller's empty-string test signals success.
            sStr = ""

        Catch ex As Exception
            sStr = ex.ToString
        End Try


        Return sStr
    End Function


    ''' <summary>
    ''' Reads the alternate headings file into a new DataSet and publishes its Alter_Headings table
    ''' through gAlter_Heads. On failure it shows a message and returns Nothing, leaving
    ''' gAlter_Heads as it was.
    ''' </summary>
    Function Get_AH() As DataTable
        Try
            Dim Alter_H As New DataSet

            Alter_H.ReadXml(gAlter_Heads_Path)

            gAlter_Heads = Alter_H.Tables.Item("Alter_Headings")


            Return gAlter_Heads


        Catch ex As Exception
            MsgBox("Error while loading altered headings. Error:" & ex.Message, vbCritical + vbOKOnly)

            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Replicates a string a given number of times
    ''' </summary>
    ''' <param name="str">String to Add</param>
    ''' <param name="intD">No of Times</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function strReplicate(ByVal str As String, _
                                ByVal intD As Integer) As String
        'Code to Replicate 0 to Simulate 1,000,000 Pattern
        Dim strReplicateResult As String

        ' Used by cWordG3 to build powers of ten. For example, "1" & strReplicate("0", 2) & "000"
        ' gives 100000.
        Dim intRCounter As Integer

        strReplicateResult = ""
        ' A count of zero or less skips the loop and returns "".
        For intRCounter = 1 To intD
            strReplicateResult = strReplicateResult & str
        Next

        strReplicate = strReplicateResult
    End Function

#Region "Amount In Words"
    ''' <summary>
    ''' Spells an amount as rupee words using the lakh and crore grouping, with up to two decimal
    ''' digits as paise. For example, 1500.5 splits into "1500" and "5". The paise become "50",
    ''' giving Rupees One Thousand Five Hundred and Paise Fifty Only, apart from extra spaces from
    ''' the helpers. Zero returns Rupees Zero Only. The split looks for "." in the Decimal's string
    ''' form.
    ''' </summary>
    Function numtowords(ByVal Num As Decimal) As String
        Dim sNameP As String
        Dim sNum As String = Num
        Dim sNPaise As String

        If Num = 0 Then
            numtowords = "Rupees Zero Only"
            Exit Function
        End If

        If InStr(1, sNum, ".") <> 0 Then
            sNPaise = Mid(sNum, InStr(1, sNum, ".") + 1)
            ' One decimal digit means tenths, so 5 is padded to 50 paise. Digits beyond two are
            ' cut, so .256 gives 25 paise.
            If Len(sNPaise) = 1 Then sNPaise = sNPaise & "0"
            If Len(sNPaise) > 2 Then sNPaise = Mid(sNPaise, 1, 2)
            sNum = Mid(sNum, 1, InStr(1, sNum, ".") - 1)
            ' The singular Rupee is used only when the whole part equals 1. IIf evaluates both
            ' branches, so cWord3 runs even when the paise are zero.
            sNameP = IIf(sNum = 1, "Rupee ", "Rupees ") + NumToWord(CDbl(sNum)) + IIf(sNPaise > 0, " and Paise" & cWord3(CDbl(sNPaise)), "")
        Else
            sNameP = IIf(sNum = 1, "Rupee ", "Rupees ") + NumToWord(CDbl(sNum))
        End If
        numtowords = sNameP & " Only"

        Return numtowords
    End Function

    ''' <summary>
    ''' The last three digits are spelled by cWord3. Everything before them goes to cWordG3, which
    ''' handles the thousand, lakh and crore groups. For example, 12345678 splits into 12345 and
    ''' 678.
    ''' </summary>
    Function NumToWord(ByVal Num As Decimal) As String
        Dim sNum As String = Num

        If Len(sNum) <= 3 Then
            NumToWord = cWord3(CDbl(sNum))
        Else
            NumToWord = cWordG3(CDbl(Mid(sNum, 1, Len(sNum) - 3))) & " " & cWord3(CDbl(Mid(sNum, Len(sNum) - 2)))
        End If
    End Function

    ''' <summary>
    ''' Spells the digits above the last three in two-digit groups from the left. An odd length
    ''' first peels off one leading digit. For example, 12345 yields One with scale 1 followed by
    ''' seven zeros (Crore), then 23 with scale 100000 (Lakh), then 45 with scale 1000 (Thousand).
    ''' Each group's scale is 1, then one zero for each digit still remaining after the group, then
    ''' "000". A group of zero adds no words at all.
    ''' </summary>
    Function cWordG3(ByVal Num As Decimal) As String
        Dim sNum As String = ""
        Dim sCVal As String = ""
        Dim RetWordStr As String = ""

        sNum = Num

        If Not Len(sNum) Mod 2 = 0 Then
            sCVal = CDbl(Mid(sNum, 1, 1))
            If sCVal <> "0" Then
                RetWordStr = retWord(sCVal)
                sCVal = CDbl("1" & strReplicate("0", Len(sNum) - 1) & "000")
                RetWordStr = RetWordStr & " " & retWord(sCVal)
            End If
            sNum = Mid(sNum, 2)
        End If

        Do While Not Len(sNum) = 0
            sCVal = CDbl(Mid(sNum, 1, 2))
            If sCVal <> "0" Then
                RetWordStr = RetWordStr & " " & cWord3(sCVal)
                sCVal = CDbl("1" & strReplicate("0", Len(sNum) - 2) & "000")
                RetWordStr = RetWordStr & " " & retWord(sCVal)
            End If
            sNum = Mid(sNum, 3)
        Loop

        cWordG3 = RetWordStr
    End Function

    ''' <summary>
    ''' Spells 0 to 999, taking the absolute value first. A three-digit value gives its hundreds
    ''' word and keeps the last two digits. Values 0 to 20 use one table entry. Larger values join
    ''' the tens word and the units word. For example, 578 gives Five Hundred Seventy Eight, and 500
    ''' gives Five Hundred with a trailing space, since 0 maps to "".
    ''' </summary>
    Function cWord3(ByVal Num As Decimal) As String
        Dim sNum As String = ""
        Dim sCVal As String = ""
        Dim RetWordStr As String = ""

        If Num < 0 Then Num = Num * -1
        sNum = Num

        If Len(sNum) = 3 Then
            sCVal = CDbl(Mid(sNum, 1, 1))
            RetWordStr = retWord(sCVal) & " Hundred"
            sNum = Mid(sNum, 2, Len(sNum))
        End If

        If Len(sNum) <= 2 Then
            If sNum >= 0 And sNum <= 20 Then
                RetWordStr = RetWordStr & " " & retWord(CDbl(sNum))
            Else
                RetWordStr = RetWordStr & " " & retWord(CDbl(Mid(sNum, 1, 1) & "0")) & " " & retWord(CDbl(Mid(sNum, 2, 1)))
            End If
        End If
        sNum = Num

        cWord3 = RetWordStr
    End Function

    ''' <summary>
    ''' Looks the number up in a fixed table of 32 entries: the numbers 0 to 20, the tens, and the
    ''' scale words Hundred, Thousand, Lakh and Crore. Any value not in the table, such as 25,
    ''' returns "".
    ''' </summary>
    Function retWord(ByVal Num As Decimal) As String
        Dim RetVal As String = ""
        Dim cSWord As Object(,)
        Dim tInt As Integer
        cSWord = {{0, ""},
                  {1, "One"}, {2, "Two"}, {3, "Three"}, {4, "Four"},
               {5, "Five"}, {6, "Six"}, {7, "Seven"}, {8, "Eight"},
               {9, "Nine"}, {10, "Ten"}, {11, "Eleven"}, {12, "Twelve"},
               {13, "Thirteen"}, {14, "Fourteen"}, {15, "Fifteen"},
               {16, "Sixteen"}, {17, "Seventeen"}, {18, "Eighteen"},
               {19, "Nineteen"}, {20, "Twenty"}, {30, "Thirty"},
               {40, "Forty"}, {50, "Fifty"}, {60, "Sixty"},
               {70, "Seventy"}, {80, "Eighty"}, {90, "Ninety"},
               {100, "Hundred"}, {1000, "Thousand"}, {100000, "Lakh"},
               {10000000, "Crore"}}

        ' UBound on the two-dimensional array gives the last row index, so the scan covers every
        ' entry.
        For tInt = 0 To UBound(cSWord)
            If Num = cSWord(tInt, 0) Then
                RetVal = cSWord(tInt, 1)
                Exit For
            End If
        Next
        retWord = RetVal
    End Function

    ''' <summary>
    ''' Breaks a count of seconds into days, hours, minutes and seconds, and omits zero parts. Parts
    ''' are prepended largest last, with commas between them. For example, 90061 gives 1 day, 1
    ''' hour, 1 minute, 1 second, and 3600 gives 1 hour. Zero or negative input returns 0 seconds.
    ''' Fractions are dropped first, so 59.9 counts as 59 seconds.
    ''' </summary>
    Public Function SecondsToText(ByVal Seconds) As String
        ' Converts a given number of seconds to text
        ' Accepted value of "Seconds": single or double type
        ' Misc: Fix([ByVal Number As Double]) handles conversions
        ' off to the integer: Fix(5.4610) = 5

        SecondsToText = ""
        Dim intDays As Integer
        Dim intHours As Integer
        Dim intMins As Integer
        Dim strAddon As String
        Dim blnAddCom As Boolean
        Try

            If Seconds <= 0 Or Not IsNumeric(Seconds) Then
                SecondsToText = "0 seconds"
                Exit Function
            Else
                Seconds = Fix(Seconds)
                If Seconds >= 86400 Then
                    intDays = Fix(Seconds / 86400)
                Else
                    intDays = 0
                End If
                If Seconds - (intDays * 86400) >= 3600 Then
                    intHours = Fix((Seconds - (intDays * 86400)) / 3600)
                Else
                    intHours = 0
                End If
                If Seconds - (intHours * 3600) - (intDays * 86400) >= 60 Then
                    intMins = Fix((Seconds - (intHours * 3600) - (intDays * 86400)) / 60)
                Else
                    intMins = 0
                End If
                'Seconds include all the remaining seconds after days, hours,
                'and minutes are calculated, therefore Seconds is always less
                'than 60 max(and 1 min at the very min, if NOT 0)
                Seconds = Seconds - (intMins * 60) - (intHours * 3600) - (intDays * 86400)
                If Seconds > 0 Then
                    SecondsToText = Seconds & " second" & AutoS(Seconds)
                End If
                If intMins > 0 Then
                    blnAddCom = Not SecondsToText = ""
                    strAddon = intMins & " minute" & AutoS(intMins)
                    If blnAddCom = True Then strAddon = strAddon & ", "
                    SecondsToText = strAddon & SecondsToText
                End If
                If intHours > 0 Then
                    blnAddCom = Not SecondsToText = ""
                    strAddon = intHours & " hour" & AutoS(intHours)
                    If blnAddCom = True Then strAddon = strAddon & ", "
                    SecondsToText = strAddon & SecondsToText
                End If
                If intDays > 0 Then
                    blnAddCom = Not SecondsToText = ""
                    strAddon = intDays & " day" & AutoS(intDays)
                    If blnAddCom = True Then strAddon = strAddon & ", "
                    SecondsToText = strAddon & SecondsToText
                End If
            End If
        Catch ex As Exception
            MsgBox("Error while changing seconds to text at SecondsToText(" & Seconds & ").Error:" & ex.Message, vbOKOnly + vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Only exactly 1 drops the plural, so 0 and 2 both get "s".
    ''' </summary>
    Public Function AutoS(ByVal Number)
        ' Returns "s" if given "Number" is greater than 1
        If Number = 1 Then
            AutoS = ""
        Else
            AutoS = "s"
        End If
    End Function

#End Region

    'Import XML File 
    Public Function ReadXMLToDT(ByVal sPath As String) As DataSet

        ' Any read failure returns an empty DataSet with no tables rather than Nothing, so callers
        ' have to check the table count.
        Dim XmlDS As New DataSet

        Try
            XmlDS.ReadXml(sPath)

            Return XmlDS
        Catch ex As Exception
            Dim ErrorDS As New DataSet
            Return ErrorDS
        End Try

    End Function

    ' Get Version Number
    Public Function Get_PIN_Details()

        Try

            ' The key is opened for writing under the local machine hive. A missing key yields
            ' Nothing, and the next line's GetValue then lands in the Catch.
            Dim StartKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Dallalin Registration", True)

            ' Takes characters two to four of the stored value, reads them as a number and
            ' multiplies by 100. For example, "015" would give 1500.
            gRegKeyVal = Val(Mid(StartKey.GetValue("PIN-LorrenexProd1[2009-10]").ToString, 2, 3)) * 100

            StartKey.Close()

            Return ""
        Catch ex As Exception
            ' Every failure path falls back to 2000, and the function returns "" in both cases.
            gRegKeyVal = 2000 'Again Error Simply Assing 2000.
            Return ""
        End Try
    End Function

#Region "Mail Related"
    ''' <summary>
    ''' Send Mail With Attachments Using MAPI
    ''' </summary>
    ''' <param name="FromEmail">From Email Address</param>
    ''' <param name="FromEmailName">From Person Name</param>
    ''' <param name="sendToEmail">Send To Email.</param>
    ''' <param name="sendToName">Name of The Recepient</param>
    ''' <param name="Subject">Subject of The Mail.</param>
    ''' <param name="Body">Body of The Mail. In Plaintext Or HTML</param>
    ''' <param name="AttachmentFile">String of File Location(s) Comma Seperated.</param>
    ''' <param name="CCEmailId">BCC Email IDs.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Set 'n' no of attachments file paths separated by comma")> _
    Public Function sendMAPImail(ByVal FromEmail As String, _
            ByVal FromEmailName As String, _
            ByVal sendToEmail As String, _
            ByVal sendToName As String, _
            ByVal Subject As String, _
            ByVal Body As String, _
            Optional ByVal AttachmentFile As String = "", _
            Optional ByVal CCEmailId As String = "") As Boolean

        ' Sends through an Outlook instance created by COM automation. The sender's display name
        ' is not used.
        Try
            Dim objOutlook As Outlook._Application
            Dim objOutAttach As Outlook.Attachment
            Dim objOutAttachS As Outlook.Attachments
            Dim objMailItem As Outlook._MailItem
            Dim FilePosToInsert As Integer

            objOutlook = New Outlook.ApplicationClass

            objMailItem = objOutlook.CreateItem(Outlook.OlItemType.olMailItem)

            'Subject Body Of The Mails.
            objMailItem.Subject = Subject

            ' The body format is chosen by the global gHTMLPath, not by a parameter. An empty
            ' value sends plain text and anything else sends HTML.
            If gHTMLPath = "" Then
                objMailItem.Body = Body
            Else
                objMailItem.HTMLBody = Body
            End If

            ' Written as Name<address>, so Outlook sends on behalf of that mailbox.
            objMailItem.SentOnBehalfOfName = FromEmailName & "<" & FromEmail & ">"

            objMailItem.To = sendToEmail

            If Not CCEmailId = "" Then
                objMailItem.BCC = CCEmailId
            End If

            '-------------Attachment Code.--------------------------------
            If gHTMLPath = "" Then
                ' Attachments are positioned just after the end of the body text.
                FilePosToInsert = objMailItem.Body.Length
            Else
                FilePosToInsert = objMailItem.HTMLBody.Length
            End If

            objOutAttachS = objMailItem.Attachments

            Dim AttachmentArr() As String
            AttachmentArr = Split(AttachmentFile, ",")

            ' Empty entries from leading, trailing or doubled commas are skipped. A path
            ' containing a comma would be split apart. Every attachment is shown under the
            ' gFormName display name.
            For Each sFileName As String In AttachmentArr
                If sFileName = "" Then Continue For
                objOutAttach = objOutAttachS.Add(sFileName, , FilePosToInsert + 1, gFormName)
            Next

            objMailItem.Send()

            ' Clears the references to the COM objects. Outlook itself is not closed here.
            objOutlook = Nothing
            objMailItem = Nothing
            objOutAttach = Nothing
            objOutAttachS = Nothing

            Return True
        Catch
            ' The catch has no exception variable, so the text comes from Err. When it contains
            ' that code, a recovery dialog is shown modally before False is returned.
            gErrMail = Err.Description

            If InStr(gErrMail, "80080005") > 0 Then
                FormErrRecover.ShowDialog()
            End If

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Send Mail With Attachments Using SMTP Client
    ''' </summary>
    ''' <param name="FromEmail">From Email To Send</param>
    ''' <param name="FromEmailName">From Person Name</param>
    ''' <param name="sendToEmail">Recepients Email Address.</param>
    ''' <param name="sendToName">Recepient Name</param>
    ''' <param name="Subject">Subject of Mail</param>
    ''' <param name="Body">Body of Mail. Plaintext or HTML</param>
    ''' <param name="AttachmentFile">Attachment Files. Comma Seperated For Multiple Attachment.</param>
    ''' <param name="SMTPServerString">SMTP Server String Name</param>
    ''' <param name="SMTPServerPort">SMTP Server Port.</param>
    ''' <param name="CCEmailID">BCC Email IDs.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Set n no of attachments file paths separated by comma")> _
    Public Function sendSMTPMAil(ByVal FromEmail As String, _
            ByVal FromEmailName As String, _
            ByVal sendToEmail As String, _
            ByVal sendToName As String, _
            ByVal Subject As String, _
            ByVal Body As String, _
            Optional ByVal AttachmentFile As String = "", _
            Optional ByVal SMTPServerString As String = "", _
            Optional ByVal SMTPServerPort As String = "", _
            Optional ByVal CCEmailID As String = "") As Boolean

        ' Declared outside the Try so the Finally block can dispose the message however the send
        ' ends.
        Dim oMessage As System.Net.Mail.MailMessage = Nothing

        Try
            Dim [client] As New System.Net.Mail.SmtpClient(SMTPServerString)

            ' A malformed sender or recipient address throws here and returns False.
            Dim oFrom As New System.Net.Mail.MailAddress(FromEmail, FromEmailName)
            Dim oTo As New System.Net.Mail.MailAddress(sendToEmail, sendToName)
            oMessage = New System.Net.Mail.MailMessage(oFrom, oTo)

            'Adding BCC Address to Send Mail
            If Not CCEmailID = "" Then
                ' The string may hold several addresses separated by commas.
                oMessage.Bcc.Add(CCEmailID)
            End If

            oMessage.Subject = Subject
            ' The body is always sent as HTML, with each CRLF turned into a line break tag.
            oMessage.IsBodyHtml = True
            oMessage.Body = Replace(Body, vbCrLf, "<br />")

            Dim AttachmentArr() As String
            AttachmentArr = Split(AttachmentFile, ",")
            For Each lAtt As String In AttachmentArr
                If lAtt = "" Then Continue For
                ' Each Attachment opens its file at once, so a missing path throws and the mail is
                ' not sent.
                Dim Attachments As New System.Net.Mail.Attachment(lAtt)
                oMessage.Attachments.Add(Attachments)
            Next

            ' The message is handed to SMTPServerString, on SMTPServerPort when one is given.
            [client].DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            ' The port string is converted to a number. A non-numeric value throws and ends in the
            ' Catch.
            If SMTPServerPort <> "" Then [client].Port = SMTPServerPort

            [client].Send(oMessage)

            Return True
        Catch

            ' The error is also left in gErrMail for the caller, as the other senders do.
            gErrMail = Err.Description

            If InStr(gErrMail, "80080005") > 0 Then
                FormErrRecover.ShowDialog()
            End If

            Return False
        Finally
            ' Releases the attached files.
            If oMessage IsNot Nothing Then oMessage.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Send Mail With Attachment Using SMTP Mail Client
    ''' </summary>
    ''' <param name="FromEmail">From Email to Send Mail</param>
    ''' <param name="FromEmailName">From Person Name</param>
    ''' <param name="sendToEmail">Recepients Email Address.</param>
    ''' <param name="sendToName">Recepients Person Name.</param>
    ''' <param name="Subject">Mail Subject.</param>
    ''' <param name="Body">Mail Body. HTML or Plaintext</param>
    ''' <param name="AttachmentFile">Attachment Files. Comma Seperated For Multiple Attachment.</param>
    ''' <param name="SMTPServerString">SMTP Server Name String</param>
    ''' <param name="SMTPServerPort">SMTP Port.</param>
    ''' <param name="CCEmailID">BCC Email IDs.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Set n no of attachments file paths separated by comma")> _
    Public Function SendMailOneAttachment(ByVal FromEmail As String, ByVal FromEmailName As String, ByVal sendToEmail As String, ByVal sendToName As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentFile As String = "", Optional ByVal SMTPServerString As String = "", Optional ByVal SMTPServerPort As String = "", Optional ByVal CCEmailID As String = "") As Boolean

        ' Unlike sendSMTPMAil, this sender logs in with the trimmed global gUserName and gPwd and
        ' requires SSL. The sender display name and recipient name are not used.
        Dim oMail As New System.Net.Mail.MailMessage()
        Dim oSMTP As New System.Net.Mail.SmtpClient()
        Dim oCredentials As New System.Net.NetworkCredential(Trim(gUserName), Trim(gPwd))

        Try
            ' The recipient string may hold several addresses separated by commas.
            oMail.To.Add(sendToEmail)

            If Not CCEmailID = "" Then
                oMail.Bcc.Add(CCEmailID)
            End If

            oMail.IsBodyHtml = True
            oMail.From = New System.Net.Mail.MailAddress(FromEmail)
            oMail.Body = Replace(Body, vbCrLf, "<br/>")
            oMail.Subject = Subject

            Dim AttachmentArr() As String
            AttachmentArr = Split(AttachmentFile, ",")
            For Each lAtt As String In AttachmentArr
                If lAtt = "" Then Continue For
                Dim Attachments As New System.Net.Mail.Attachment(lAtt)
                oMail.Attachments.Add(Attachments)
            Next

            'Specify the SMTP server name and port to send from.

            oSMTP.Host = SMTPServerString
            ' The port is always assigned, so an empty or non-numeric SMTPServerPort fails the
            ' conversion and the function returns False without sending.
            oSMTP.Port = SMTPServerPort

            oSMTP.Credentials = oCredentials
            ' The login goes over an encrypted (STARTTLS) connection only.
            oSMTP.EnableSsl = True

            'Send the message.
            oSMTP.Send(oMail)
            Return True

        Catch

            ' Keeps the error text for the caller and shows the recovery dialog under the same
            ' condition as the other senders.
            gErrMail = Err.Description

            If InStr(gErrMail, "80080005") > 0 Then
                FormErrRecover.ShowDialog()
            End If

            Return False
        Finally
            ' Releases the attached files.
            oMail.Dispose()
        End Try

    End Function
#End Region

End Module

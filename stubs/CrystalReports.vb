' Stand-in for the report engine (CrystalDecisions.CrystalReports.Engine and CrystalDecisions.Shared),
' which no registry serves. It is a plain renderer, not a rebuild: Load reads a template written in
' the plain XML form that the templates shipped beside the program use, and ExportToDisk writes a
' real PDF (through PDFsharp) with the texts of the objects that are not suppressed, in section
' order, the record selection formula, and the rows of a data set handed in.
Imports System.IO
Imports System.Xml
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace CrystalDecisions.Shared
    Public Enum Alignment
        DefaultAlign = 0
        LeftAlign = 1
        HorizontalCenterAlign = 2
        RightAlign = 3
    End Enum

    Public Enum ExportFormatType
        NoFormat = 0
        PortableDocFormat = 5
    End Enum

    Public Enum ExportDestinationType
        NoDestination = 0
        DiskFile = 1
    End Enum

    Public Interface IConnectionInfo
        ReadOnly Property ServerName As String
        ReadOnly Property DatabaseName As String
        Sub SetConnection(server As String, database As String, user As String, password As String)
    End Interface

    Public Class PdfRtfWordFormatOptions
        Public Property UsePageRange As Boolean
    End Class

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class ExportOptions
        Public Property ExportFormatType As ExportFormatType
        Public Property ExportFormatOptions As Object
        Public Property ExportDestinationType As ExportDestinationType
        Public Property DestinationOptions As Object
    End Class
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Friend Module Lookup
        ''' <summary>The item whose name matches (case aside); a name that the template lacks fails.</summary>
        Friend Function Named(Of T)(items As IEnumerable(Of T), nameOfItem As Func(Of T, String), name As String, missing As String) As T
            For Each item In items
                If String.Equals(nameOfItem(item), name, StringComparison.OrdinalIgnoreCase) Then Return item
            Next
            Throw New ArgumentException(missing)
        End Function
    End Module

    Public Class ObjectFormat
        Public Property EnableSuppress As Boolean
        Public Property HorizontalAlignment As CrystalDecisions.Shared.Alignment
    End Class

    Public Class ReportObject
        Public Property Name As String
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public ReadOnly Property ObjectFormat As New ObjectFormat
        Friend Overridable ReadOnly Property PrintedText As String
            Get
                ' Boxes and blob fields print nothing in this stub, unlike Crystal Reports, which
                ' draws them on the page.
                Return ""
            End Get
        End Property
    End Class

    Public Class TextObject
        Inherits ReportObject
        Public Property Text As String = ""
        Public Property Color As Color = Color.Black
        Friend Overrides ReadOnly Property PrintedText As String
            Get
                Return Text
            End Get
        End Property
    End Class

    ''' <summary>A database field; it prints the field reference that the template gives it.</summary>
    Public Class FieldObject
        Inherits ReportObject
        Friend Property Field As String = ""
        Friend Overrides ReadOnly Property PrintedText As String
            Get
                ' The field prints the reference text that the template gives it, not a value from
                ' the data, unlike Crystal Reports, which fills each field from the bound record.
                Return Field
            End Get
        End Property
    End Class

    Public Class BoxObject
        Inherits ReportObject
    End Class

    Public Class BlobFieldObject
        Inherits ReportObject
    End Class

    Public Class ReportObjects
        Friend ReadOnly List As New List(Of ReportObject)
        Default Public ReadOnly Property Item(name As String) As ReportObject
            Get
                Return Named(List, Function(o) o.Name, name, "The report object '" & name & "' is not in this section.")
            End Get
        End Property
    End Class

    Public Class Section
        Friend Property Page As Integer = 1
        Friend Property Condition As String = ""
        Public ReadOnly Property ReportObjects As New ReportObjects
    End Class

    Public Class Sections
        Friend ReadOnly Map As New SortedDictionary(Of Integer, Section)
        Default Public ReadOnly Property Item(index As Integer) As Section
            Get
                If Not Map.ContainsKey(index) Then Throw New IndexOutOfRangeException("The report has no section " & index & ".")
                Return Map(index)
            End Get
        End Property
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Sections As New Sections
    End Class

    Public Class ConnectionInfo
        Implements CrystalDecisions.Shared.IConnectionInfo
        Public Property ServerName As String Implements CrystalDecisions.Shared.IConnectionInfo.ServerName
        Public Property DatabaseName As String Implements CrystalDecisions.Shared.IConnectionInfo.DatabaseName
        Friend Property Password As String = ""
        ''' <summary>
        ''' The user argument is dropped in this stub, while Crystal Reports keeps it as the
        ''' connection's user id.
        ''' </summary>
        Public Sub SetConnection(server As String, database As String, user As String, password As String) Implements CrystalDecisions.Shared.IConnectionInfo.SetConnection
            ServerName = server
            DatabaseName = database
            Me.Password = password
        End Sub
    End Class

    Public Class DataSourceConnections
        Implements IEnumerable(Of CrystalDecisions.Shared.IConnectionInfo)
        Friend ReadOnly List As New List(Of CrystalDecisions.Shared.IConnectionInfo)
        Default Public ReadOnly Property Item(server As String, database As String) As CrystalDecisions.Shared.IConnectionInfo
            Get
                For Each c In List
                    If c.ServerName = server AndAlso c.DatabaseName = database Then Return c
                Next
                Throw New ArgumentException("The report has no connection to " & server & " / " & database & ".")
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of CrystalDecisions.Shared.IConnectionInfo) Implements IEnumerable(Of CrystalDecisions.Shared.IConnectionInfo).GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Table
        Public Property Name As String
        Friend Property Data As DataTable
        Public Sub SetDataSource(data As DataTable)
            Me.Data = data
        End Sub
    End Class

    Public Class Tables
        Friend ReadOnly List As New List(Of Table)
        Default Public ReadOnly Property Item(name As String) As Table
            Get
                Return Named(List, Function(t) t.Name, name, "The report has no table '" & name & "'.")
            End Get
        End Property
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables
    End Class

    Public Class Subreports
        Implements IEnumerable(Of ReportDocument)
        Friend ReadOnly List As New List(Of ReportDocument)
        Default Public ReadOnly Property Item(name As String) As ReportDocument
            Get
                Return Named(List, Function(r) r.Name, name, "The report has no subreport '" & name & "'.")
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ReportDocument) Implements IEnumerable(Of ReportDocument).GetEnumerator
            Return List.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Template form: &lt;report records="F16" order="Employee_Serial_Number"&gt; holding &lt;connection
    ''' server="" database=""/&gt;, &lt;table name=""/&gt;, &lt;section index="" page="" when=""&gt; with
    ''' &lt;text name=""&gt;, &lt;field name=""&gt;, &lt;box name=""/&gt; and &lt;blob name=""/&gt;, and
    ''' &lt;subreport name="" page="" when="" row=""&gt; of the same form. "when" names a Boolean column of
    ''' the Options table that must be True for the section to print; "row" names a column of the record
    ''' that must hold a non-zero amount.
    ''' </summary>
    Public Class ReportDocument
        Implements IDisposable

        Private _definition As ReportDefinition
        Private _connections As DataSourceConnections
        Private _database As Database
        Private _subreports As Subreports
        Private _data As DataSet
        Private _recordTable As String = ""
        Private _recordOrder As String = ""
        Friend Property Page As Integer = 1
        Friend Property Condition As String = ""
        Friend Property RowCondition As String = ""

        Public Property Name As String = ""
        Public Property RecordSelectionFormula As String = ""

        Public ReadOnly Property ReportDefinition As ReportDefinition
            Get
                Return Loaded(_definition)
            End Get
        End Property
        Public ReadOnly Property DataSourceConnections As DataSourceConnections
            Get
                Return Loaded(_connections)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Loaded(_database)
            End Get
        End Property
        Public ReadOnly Property Subreports As Subreports
            Get
                Return Loaded(_subreports)
            End Get
        End Property

        Private Function Loaded(Of T)(part As T) As T
            If part Is Nothing Then Throw New InvalidOperationException("The report is not loaded.")
            Return part
        End Function

        Public Sub Load(fileName As String)
            Dim doc As New XmlDocument
            ' Reads a plain XML template; Crystal Reports loads its own .rpt report files instead.
            doc.Load(fileName)
            Dim root = doc.DocumentElement
            _recordTable = root.GetAttribute("records")
            _recordOrder = root.GetAttribute("order")
            ReadPart(root)
            RecordSelectionFormula = ""
            _data = Nothing
        End Sub

        Private Sub ReadPart(node As XmlElement)
            _definition = New ReportDefinition
            _connections = New DataSourceConnections
            _database = New Database
            _subreports = New Subreports
            For Each child As XmlElement In node.ChildNodes.OfType(Of XmlElement)()
                Select Case child.Name
                    Case "connection"
                        _connections.List.Add(New ConnectionInfo With {.ServerName = child.GetAttribute("server"), .DatabaseName = child.GetAttribute("database")})
                    Case "table"
                        _database.Tables.List.Add(New Table With {.Name = child.GetAttribute("name")})
                    Case "section"
                        Dim s As New Section With {.Page = PageOf(child), .Condition = child.GetAttribute("when")}
                        For Each o As XmlElement In child.ChildNodes.OfType(Of XmlElement)()
                            s.ReportObjects.List.Add(ReadObject(o))
                        Next
                        _definition.Sections.Map(CInt(child.GetAttribute("index"))) = s
                    Case "subreport"
                        Dim sub1 As New ReportDocument With {.Name = child.GetAttribute("name"), .Page = PageOf(child), .Condition = child.GetAttribute("when"), .RowCondition = child.GetAttribute("row")}
                        sub1.ReadPart(child)
                        _subreports.List.Add(sub1)
                End Select
            Next
        End Sub

        Private Shared Function PageOf(node As XmlElement) As Integer
            Return If(node.HasAttribute("page"), CInt(node.GetAttribute("page")), 1)
        End Function

        Private Shared Function ReadObject(node As XmlElement) As ReportObject
            Dim o As ReportObject
            Select Case node.Name
                Case "text" : o = New TextObject With {.Text = node.InnerText}
                Case "field" : o = New FieldObject With {.Field = node.InnerText}
                Case "box" : o = New BoxObject
                Case Else : o = New BlobFieldObject
            End Select
            o.Name = node.GetAttribute("name")
            Return o
        End Function

        ''' <summary>Fails when a connection names a database file that does not exist.</summary>
        Public Sub VerifyDatabase()
            ' Only checks that each named database file exists; Crystal Reports' VerifyDatabase
            ' compares the report with the database itself.
            For Each c In DataSourceConnections
                If c.DatabaseName <> "" AndAlso Not File.Exists(c.DatabaseName) Then Throw New FileNotFoundException("The database '" & c.DatabaseName & "' cannot be found.")
            Next
        End Sub

        Public Sub SetDataSource(data As DataSet)
            _data = data
        End Sub

        Public Sub Export(options As CrystalDecisions.Shared.ExportOptions)
            ' Only the disk file name is read here; the format options and the destination type
            ' are ignored, whereas Crystal Reports honours the chosen destination.
            ExportToDisk(options.ExportFormatType, CType(options.DestinationOptions, CrystalDecisions.Shared.DiskFileDestinationOptions).DiskFileName)
        End Sub

        Public Sub ExportToDisk(format As CrystalDecisions.Shared.ExportFormatType, fileName As String)
            ' Only PDF is exported by this stub; Crystal Reports also exports other formats such
            ' as Word, Excel and RTF.
            If format <> CrystalDecisions.Shared.ExportFormatType.PortableDocFormat Then Throw New NotSupportedException("Only PDF export is supported.")
            Loaded(_definition)
            PdfFonts.Register()
            Using pdf As New PdfDocument
                If _data IsNot Nothing AndAlso _recordTable <> "" AndAlso _data.Tables.Contains(_recordTable) Then
                    ' Every row of the record table gets its own pages, and the record selection
                    ' formula filters none of them, unlike Crystal Reports; the formula is only
                    ' printed as text on the first page of each record.
                    For Each row As DataRow In _data.Tables(_recordTable).Select("", _recordOrder)
                        WriteRecord(pdf, row)
                    Next
                Else
                    WriteRecord(pdf, Nothing)
                End If
                pdf.Save(fileName)
            End Using
        End Sub

        ''' <summary>Writes the pages of one record: the sections of each page, then the subreports.</summary>
        Private Sub WriteRecord(pdf As PdfDocument, row As DataRow)
            Dim pages = _definition.Sections.Map.Values.Where(Function(s) Prints(s.Condition)).Select(Function(s) s.Page).Distinct().OrderBy(Function(p) p).ToList()
            For Each p In pages
                Dim lines As New List(Of Tuple(Of String, Color))
                If p = pages(0) Then
                    If RecordSelectionFormula <> "" Then lines.Add(Tuple.Create("Selection: " & RecordSelectionFormula, Color.Black))
                    If row IsNot Nothing Then
                        For Each col As DataColumn In row.Table.Columns
                            lines.Add(Tuple.Create(col.ColumnName & ": " & row(col).ToString, Color.Black))
                        Next
                    End If
                End If
                AddTexts(lines, Me, p)
                WritePage(pdf, lines)
            Next
            For Each sub1 In _subreports.List
                If Prints(sub1.Condition) AndAlso (sub1.RowCondition = "" OrElse row Is Nothing OrElse Val(row(sub1.RowCondition).ToString) <> 0) Then
                    Dim lines As New List(Of Tuple(Of String, Color))
                    For Each p In sub1._definition.Sections.Map.Values.Select(Function(s) s.Page).Distinct()
                        AddTexts(lines, sub1, p)
                    Next
                    WritePage(pdf, lines)
                End If
            Next
        End Sub

        Private Sub AddTexts(lines As List(Of Tuple(Of String, Color)), part As ReportDocument, page As Integer)
            For Each s In part._definition.Sections.Map.Values.Where(Function(x) x.Page = page AndAlso Prints(x.Condition))
                For Each o In s.ReportObjects.List
                    If Not o.ObjectFormat.EnableSuppress AndAlso o.PrintedText <> "" Then
                        lines.Add(Tuple.Create(o.PrintedText, If(TypeOf o Is TextObject, CType(o, TextObject).Color, Color.Black)))
                    End If
                Next
            Next
        End Sub

        ''' <summary>True when the condition is empty or names a True column of the Options table.</summary>
        Private Function Prints(condition As String) As Boolean
            If condition = "" Then Return True
            For Each t In _database.Tables.List
                If t.Data IsNot Nothing AndAlso t.Data.Columns.Contains(condition) AndAlso t.Data.Rows.Count > 0 Then
                    Dim value = t.Data.Rows(0)(condition).ToString
                    Return value.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse value = "1"
                End If
            Next
            Return False
        End Function

        Private Shared Sub WritePage(pdf As PdfDocument, lines As List(Of Tuple(Of String, Color)))
            Dim page = pdf.AddPage()
            ' Texts are drawn as plain lines from the top left, so the objects' position, size and
            ' horizontal alignment have no effect, unlike Crystal Reports, which places and aligns
            ' each object.
            Using gfx = XGraphics.FromPdfPage(page)
                Dim font As New XFont(PdfFonts.Family, 8)
                Dim y As Double = 30
                For Each line In lines
                    Dim brush As New XSolidBrush(XColor.FromArgb(line.Item2.ToArgb()))
                    For Each part In Wrap(line.Item1, 110)
                        If y > page.Height.Point - 20 Then Exit For
                        gfx.DrawString(part, font, brush, 30, y)
                        y += 11
                    Next
                Next
            End Using
        End Sub

        Private Shared Iterator Function Wrap(text As String, width As Integer) As IEnumerable(Of String)
            For Each para In text.Replace(vbCr, "").Split(ChrW(10))
                Dim rest = para
                Do
                    If rest.Length <= width Then Yield rest : Exit Do
                    Dim cut = rest.LastIndexOf(" "c, width)
                    If cut <= 0 Then cut = width
                    Yield rest.Substring(0, cut)
                    rest = rest.Substring(cut).TrimStart()
                Loop
            Next
        End Function

        Public Sub Close()
            _definition = Nothing
            _connections = Nothing
            _database = Nothing
            _subreports = Nothing
            _data = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class
End Namespace

' Part of the stand-ins in stubs/: the font that the report stand-in draws its PDF text with. PDFsharp
' needs a resolver that hands it a TrueType file; DejaVu Sans comes from Debian's fonts-dejavu-core.
Imports System.IO
Imports PdfSharp.Fonts

Friend Class PdfFonts
    Implements IFontResolver

    Friend Const Family As String = "DejaVu Sans"
    Private Shared ReadOnly Candidates As String() = {
        "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf",
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "arial.ttf")}

    Friend Shared Sub Register()
        SyncLock Candidates
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New PdfFonts
        End SyncLock
    End Sub

    Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Return New FontResolverInfo(Family)
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
        For Each f In Candidates
            If File.Exists(f) Then Return File.ReadAllBytes(f)
        Next
        Throw New FileNotFoundException("No TrueType font found (install fonts-dejavu-core).")
    End Function
End Class

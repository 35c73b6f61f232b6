' Stand-in for Office's shared object model (Microsoft.Office.Core): a document's theme (colours and
' fonts). A theme starts as Office's default one and can load a theme file (.thmx, or its XML parts).
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Core

    Partial Public Class OfficeTheme
        Public ReadOnly Property ThemeColorScheme As New ThemeColorScheme()
        Public ReadOnly Property ThemeFontScheme As New ThemeFontScheme()

        ''' <summary>Le XML du thème d'un fichier .thmx (ou le fichier lui-même s'il est en XML).</summary>
        Friend Shared Function ReadThemeXml(fileName As String) As XDocument
            ' A missing file, a package with no theme part or a file that is neither a package nor
            ' XML raises a .NET exception (FileNotFoundException, InvalidDataException or an XML
            ' error) in this stub, unlike Office, whose object model reports a failed Load as a
            ' COMException.
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("Theme file not found.", fileName)
            Try
                Using zip = ZipFile.OpenRead(fileName)
                    Dim entry = zip.Entries.FirstOrDefault(Function(e) e.FullName.StartsWith("theme/theme/theme", StringComparison.OrdinalIgnoreCase) AndAlso e.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase))
                    If entry Is Nothing Then Throw New InvalidDataException("No theme part in " & fileName)
                    Using s = entry.Open()
                        Return XDocument.Load(s)
                    End Using
                End Using
            Catch ex As InvalidDataException When Not ex.Message.StartsWith("No theme part")
                Return XDocument.Load(fileName)
            End Try
        End Function

        Friend Shared ReadOnly DrawingML As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
    End Class

    Partial Public Class ThemeColorScheme
        Implements IEnumerable

        ' Ordre des couleurs d'un schéma (MsoThemeColorSchemeIndex 1 à 12).
        Private Shared ReadOnly Slots As String() = {"dk1", "lt1", "dk2", "lt2", "accent1", "accent2", "accent3", "accent4", "accent5", "accent6", "hlink", "folHlink"}
        ' Le thème Office par défaut.
        Private Shared ReadOnly OfficeColors As String() = {"000000", "FFFFFF", "44546A", "E7E6E6", "5B9BD5", "ED7D31", "A5A5A5", "FFC000", "4472C4", "70AD47", "0563C1", "954F72"}

        Private ReadOnly items As New List(Of ThemeColor)

        Public Sub New()
            For i = 0 To Slots.Length - 1
                items.Add(New ThemeColor(CType(i + 1, MsoThemeColorSchemeIndex)) With {.RGB = ToRgb(OfficeColors(i))})
            Next
        End Sub

        ''' <summary>
        ''' An index outside 1 to 12 raises ArgumentOutOfRangeException from the list in this stub,
        ''' unlike Office, which reports a bad index as a COMException.
        ''' </summary>
        Public Function Colors(Index As MsoThemeColorSchemeIndex) As ThemeColor
            Return items(CInt(Index) - 1)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Sub Load(FileName As String)
            Dim scheme = OfficeTheme.ReadThemeXml(FileName).Descendants(OfficeTheme.DrawingML + "clrScheme").FirstOrDefault()
            If scheme Is Nothing Then Throw New InvalidDataException("No colour scheme in " & FileName)
            For i = 0 To Slots.Length - 1
                Dim slot = scheme.Element(OfficeTheme.DrawingML + Slots(i))
                If slot Is Nothing Then Continue For
                Dim srgb = slot.Element(OfficeTheme.DrawingML + "srgbClr")
                Dim sys = slot.Element(OfficeTheme.DrawingML + "sysClr")
                Dim hex = If(srgb IsNot Nothing, CStr(srgb.Attribute("val")), If(sys IsNot Nothing, CStr(sys.Attribute("lastClr")), Nothing))
                If hex IsNot Nothing Then items(i).RGB = ToRgb(hex)
            Next
        End Sub

        ' Office range une couleur en RGB comme R + G*256 + B*65536.
        Private Shared Function ToRgb(hex As String) As Integer
            Dim v = Convert.ToInt32(hex, 16)
            Return ((v >> 16) And &HFF) Or (v And &HFF00) Or ((v And &HFF) << 16)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Partial Public Class ThemeColor
        Friend Sub New(index As MsoThemeColorSchemeIndex)
            ThemeColorSchemeIndex = index
        End Sub
        Public ReadOnly Property ThemeColorSchemeIndex As MsoThemeColorSchemeIndex
        Public Property RGB As Integer
    End Class

    Partial Public Class ThemeFontScheme
        Public ReadOnly Property MajorFont As New ThemeFonts("Calibri Light")
        Public ReadOnly Property MinorFont As New ThemeFonts("Calibri")

        Public Sub Load(FileName As String)
            Dim scheme = OfficeTheme.ReadThemeXml(FileName).Descendants(OfficeTheme.DrawingML + "fontScheme").FirstOrDefault()
            If scheme Is Nothing Then Throw New InvalidDataException("No font scheme in " & FileName)
            MajorFont.Load(scheme.Element(OfficeTheme.DrawingML + "majorFont"))
            MinorFont.Load(scheme.Element(OfficeTheme.DrawingML + "minorFont"))
        End Sub
    End Class

    ''' <summary>Les polices d'un thème : latine, d'Asie orientale, de script complexe.</summary>
    Partial Public Class ThemeFonts
        Implements IEnumerable

        Private Shared ReadOnly Scripts As String() = {"latin", "ea", "cs"}
        Private ReadOnly items As New List(Of ThemeFont)

        Friend Sub New(latin As String)
            items.Add(New ThemeFont With {.Name = latin})
            items.Add(New ThemeFont With {.Name = ""})
            items.Add(New ThemeFont With {.Name = ""})
        End Sub

        Default Public ReadOnly Property Item(Index As MsoFontLanguageIndex) As ThemeFont
            Get
                Return items(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Friend Sub Load(fonts As XElement)
            If fonts Is Nothing Then Return
            For i = 0 To Scripts.Length - 1
                Dim font = fonts.Element(OfficeTheme.DrawingML + Scripts(i))
                If font IsNot Nothing Then items(i).Name = CStr(font.Attribute("typeface"))
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Partial Public Class ThemeFont
        Public Property Name As String
    End Class

End Namespace

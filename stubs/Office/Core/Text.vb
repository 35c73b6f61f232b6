' Stand-in for Office's shared object model (Microsoft.Office.Core): the text of a shape (TextFrame2,
' TextRange2) and its formatting (Font2, ParagraphFormat2, ...). The text is held in memory with the
' formatting of each character; a range reads a value that its characters share, or "mixed".
Namespace Global.Microsoft.Office.Core

    ''' <summary>Le texte d'une forme et la mise en forme de chacun de ses caractères.</summary>
    Friend NotInheritable Class TextStore
        Friend Text As String = ""
        Friend ReadOnly Formats As New Dictionary(Of String, List(Of Object))
        Friend ReadOnly Defaults As New Dictionary(Of String, Object)

        ' La valeur du caractère index, ou celle du texte vide.
        Friend Function ValueAt(key As String, index As Integer, ByRef value As Object) As Boolean
            Dim list As List(Of Object) = Nothing
            If index >= 0 AndAlso index < Text.Length AndAlso Formats.TryGetValue(key, list) AndAlso list(index) IsNot Nothing Then
                value = list(index)
                Return True
            End If
            Return Defaults.TryGetValue(key, value)
        End Function

        Friend Sub SetValue(key As String, start As Integer, length As Integer, value As Object)
            ' Le texte vide garde la mise en forme de ce qui y sera écrit ; un point d'insertion, aucune.
            If Text.Length = 0 Then
                Defaults(key) = value
                Return
            End If
            If length <= 0 Then Return
            Dim list As List(Of Object) = Nothing
            If Not Formats.TryGetValue(key, list) Then
                list = New List(Of Object)(New Object(Text.Length - 1) {})
                Formats(key) = list
            End If
            For i = start To Math.Min(start + length, Text.Length) - 1
                list(i) = value
            Next
        End Sub

        ' Remplace un morceau du texte : les nouveaux caractères prennent la mise en forme du premier remplacé.
        Friend Sub Replace(start As Integer, length As Integer, newText As String)
            For Each list In Formats.Values
                Dim model = If(start < list.Count, list(start), If(start > 0, list(start - 1), Nothing))
                list.RemoveRange(start, length)
                list.InsertRange(start, Enumerable.Repeat(model, newText.Length))
            Next
            Text = Text.Remove(start, length).Insert(start, newText)
        End Sub
    End Class

    Partial Public Class TextFrame2

        Public Sub New()
            TextRange = New TextRange2()
        End Sub

        Public ReadOnly Property TextRange As TextRange2

        Public ReadOnly Property HasText As MsoTriState
            Get
                Return If(TextRange.Length > 0, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public Property Orientation As MsoTextOrientation = MsoTextOrientation.msoTextOrientationHorizontal
        Public Property VerticalAnchor As MsoVerticalAnchor = MsoVerticalAnchor.msoAnchorTop
        Public ReadOnly Property ThreeD As New ThreeDFormat()

    End Class

    ''' <summary>Un morceau du texte (tout le texte, des paragraphes, des mots, des caractères...).</summary>
    Partial Public Class TextRange2
        Implements IEnumerable

        Friend ReadOnly Store As TextStore
        Private ReadOnly units As List(Of TextRange2)
        Private ReadOnly whole As Boolean
        Private spanLength As Integer

        ''' <summary>Un texte neuf, pour la forme qui le porte : ce morceau-ci en couvre toujours la totalité.</summary>
        Public Sub New(Optional text As String = "")
            Me.New(New TextStore With {.Text = If(text, "")}, 0, 0, Nothing)
            whole = True
        End Sub

        Friend Sub New(store As TextStore, start As Integer, length As Integer, units As List(Of TextRange2))
            Me.Store = store
            StartIndex = start
            spanLength = length
            Me.units = units
        End Sub

        Friend ReadOnly Property StartIndex As Integer

        ''' <summary>Position du premier caractère, comptée à partir de 1 comme dans Office.</summary>
        Public ReadOnly Property Start As Integer
            Get
                Return StartIndex + 1
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return If(whole, Store.Text.Length, spanLength)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return If(units Is Nothing, 1, units.Count)
            End Get
        End Property

        Public Property Text As String
            Get
                Return Store.Text.Substring(StartIndex, Math.Min(Length, Store.Text.Length - StartIndex))
            End Get
            Set(value As String)
                Store.Replace(StartIndex, Length, If(value, ""))
                spanLength = If(value, "").Length
            End Set
        End Property

        Default Public ReadOnly Property Item(index As Object) As TextRange2
            Get
                If units Is Nothing Then Return Me
                Return units(CInt(index) - 1)
            End Get
        End Property

        Public ReadOnly Property Font As New Font2(Me)
        Public ReadOnly Property ParagraphFormat As New ParagraphFormat2(Me)

        Public Property LanguageID As MsoLanguageID
            Get
                Return CType(GetValue("LanguageID", MsoLanguageID.msoLanguageIDNone, MsoLanguageID.msoLanguageIDMixed), MsoLanguageID)
            End Get
            Set(value As MsoLanguageID)
                SetValue("LanguageID", value)
            End Set
        End Property

        Public Function Paragraphs(Optional Start As Integer = -1, Optional Length As Integer = -1) As TextRange2
            Return Pick(Split(AddressOf ParagraphBounds), Start, Length)
        End Function

        Public Function Lines(Optional Start As Integer = -1, Optional Length As Integer = -1) As TextRange2
            Return Pick(Split(AddressOf LineBounds), Start, Length)
        End Function

        Public Function Sentences(Optional Start As Integer = -1, Optional Length As Integer = -1) As TextRange2
            Return Pick(Split(AddressOf SentenceBounds), Start, Length)
        End Function

        Public Function Words(Optional Start As Integer = -1, Optional Length As Integer = -1) As TextRange2
            Return Pick(Split(AddressOf WordBounds), Start, Length)
        End Function

        Public Function Characters(Optional Start As Integer = -1, Optional Length As Integer = -1) As TextRange2
            Dim chars As New List(Of TextRange2)
            For i = 0 To Me.Length - 1
                chars.Add(New TextRange2(Store, StartIndex + i, 1, Nothing))
            Next
            Return Pick(chars, Start, Length)
        End Function

        ''' <summary>Le même morceau sans les espaces et fins de paragraphe qui l'entourent.</summary>
        Public ReadOnly Property TrimText As TextRange2
            Get
                Dim t = Text
                Dim lead = t.Length - t.TrimStart().Length
                Return New TextRange2(Store, StartIndex + lead, t.Trim().Length, Nothing)
            End Get
        End Property

        Public Sub Delete()
            Text = ""
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return If(units, New List(Of TextRange2) From {Me}).GetEnumerator()
        End Function

        ' --- mise en forme : la valeur commune aux caractères du morceau, sinon "mixed" ---

        Friend Function GetValue(key As String, defaultValue As Object, mixed As Object) As Object
            Dim first As Object = Nothing
            If Not Store.ValueAt(key, StartIndex, first) Then first = defaultValue
            For i = StartIndex + 1 To StartIndex + Length - 1
                Dim other As Object = Nothing
                If Not Store.ValueAt(key, i, other) Then other = defaultValue
                If Not Object.Equals(first, other) Then Return mixed
            Next
            Return first
        End Function

        Friend Sub SetValue(key As String, value As Object)
            Store.SetValue(key, StartIndex, Length, value)
        End Sub

        ' --- découpage ---

        Private Function Split(bounds As Func(Of String, List(Of Integer()))) As List(Of TextRange2)
            Dim result As New List(Of TextRange2)
            For Each b In bounds(Text)
                result.Add(New TextRange2(Store, StartIndex + b(0), b(1), Nothing))
            Next
            Return result
        End Function

        Private Function Pick(items As List(Of TextRange2), start As Integer, length As Integer) As TextRange2
            If start < 0 Then Return New TextRange2(Store, StartIndex, Me.Length, items)
            If start > items.Count Then Return New TextRange2(Store, StartIndex + Me.Length, 0, Nothing)
            Dim last = Math.Min(items.Count, start + Math.Max(length, 1) - 1)
            Dim first = items(start - 1)
            Return New TextRange2(Store, first.StartIndex, items(last - 1).StartIndex + items(last - 1).Length - first.StartIndex, Nothing)
        End Function

        ' Un paragraphe finit par un retour chariot, qu'il garde.
        Private Shared Function ParagraphBounds(t As String) As List(Of Integer())
            Return Cut(t, Function(s, i) s(i) = vbCr(0) OrElse (s(i) = vbLf(0) AndAlso (i = 0 OrElse s(i - 1) <> vbCr(0))))
        End Function

        ' Sans mise en page, une ligne finit à une fin de paragraphe ou à un saut de ligne.
        Private Shared Function LineBounds(t As String) As List(Of Integer())
            Return Cut(t, Function(s, i) s(i) = vbCr(0) OrElse s(i) = vbLf(0) OrElse s(i) = ChrW(11))
        End Function

        Private Shared Function SentenceBounds(t As String) As List(Of Integer())
            Return Cut(t, Function(s, i) (".!?" & vbCr).IndexOf(s(i)) >= 0 AndAlso (i + 1 = s.Length OrElse Char.IsWhiteSpace(s(i + 1)) OrElse s(i) = vbCr(0)))
        End Function

        ' Un mot : des lettres ou chiffres suivis de leurs espaces ; tout autre signe est un mot à lui seul.
        Private Shared Function WordBounds(t As String) As List(Of Integer())
            Dim result As New List(Of Integer())
            Dim i = 0
            While i < t.Length
                Dim start = i
                If Char.IsLetterOrDigit(t(i)) OrElse t(i) = "'"c OrElse t(i) = "’"c Then
                    While i < t.Length AndAlso (Char.IsLetterOrDigit(t(i)) OrElse t(i) = "'"c OrElse t(i) = "’"c)
                        i += 1
                    End While
                Else
                    i += 1
                End If
                While i < t.Length AndAlso (t(i) = " "c OrElse t(i) = vbTab(0))
                    i += 1
                End While
                result.Add({start, i - start})
            End While
            Return result
        End Function

        Private Shared Function Cut(t As String, isEnd As Func(Of String, Integer, Boolean)) As List(Of Integer())
            Dim result As New List(Of Integer())
            Dim start = 0
            For i = 0 To t.Length - 1
                If isEnd(t, i) Then
                    Dim [end] = i + 1
                    If t(i) = vbCr(0) AndAlso [end] < t.Length AndAlso t([end]) = vbLf(0) Then [end] += 1 : i += 1
                    result.Add({start, [end] - start})
                    start = [end]
                End If
            Next
            If start < t.Length OrElse result.Count = 0 Then result.Add({start, t.Length - start})
            Return result
        End Function

    End Class

    ''' <summary>Une partie de la mise en forme d'un morceau de texte, rangée sous un préfixe.</summary>
    Public MustInherit Class TextFormatPart
        Friend ReadOnly Range As TextRange2
        Friend ReadOnly Prefix As String

        Friend Sub New(range As TextRange2, prefix As String)
            Me.Range = range
            Me.Prefix = prefix
        End Sub

        Friend Function Read(Of T)(name As String, defaultValue As T, mixed As T) As T
            Return CType(Range.GetValue(Prefix & name, defaultValue, mixed), T)
        End Function

        Friend Sub Write(name As String, value As Object)
            Range.SetValue(Prefix & name, value)
        End Sub
    End Class

    Partial Public Class Font2
        Inherits TextFormatPart

        Friend Sub New(range As TextRange2)
            MyBase.New(range, "Font.")
            Fill = New FillFormat(range, "Font.Fill.")
            Shadow = New ShadowFormat(range, "Font.Shadow.")
            Line = New LineFormat(range, "Font.Line.")
        End Sub

        Public ReadOnly Property Fill As FillFormat
        Public ReadOnly Property Shadow As ShadowFormat
        Public ReadOnly Property Line As LineFormat

        Public Property Name As String
            Get
                ' Text never formatted reads Calibri here, and size 18 below, as fixed values,
                ' whereas Office takes them from the shape's placeholder and theme.
                Return Read("Name", "Calibri", "")
            End Get
            Set(value As String)
                Write("Name", value)
            End Set
        End Property

        Public Property Size As Single
            Get
                Return Read("Size", 18.0F, -2.0F)
            End Get
            Set(value As Single)
                Write("Size", value)
            End Set
        End Property

        Public Property Bold As MsoTriState
            Get
                Return Read("Bold", MsoTriState.msoFalse, MsoTriState.msoTriStateMixed)
            End Get
            Set(value As MsoTriState)
                Write("Bold", value)
            End Set
        End Property

        Public Property Italic As MsoTriState
            Get
                Return Read("Italic", MsoTriState.msoFalse, MsoTriState.msoTriStateMixed)
            End Get
            Set(value As MsoTriState)
                Write("Italic", value)
            End Set
        End Property

        Public Property UnderlineStyle As MsoTextUnderlineType
            Get
                Return Read("UnderlineStyle", MsoTextUnderlineType.msoNoUnderline, MsoTextUnderlineType.msoUnderlineMixed)
            End Get
            Set(value As MsoTextUnderlineType)
                Write("UnderlineStyle", value)
            End Set
        End Property

        Public Property Kerning As Single
            Get
                Return Read("Kerning", 0.0F, -2.0F)
            End Get
            Set(value As Single)
                Write("Kerning", value)
            End Set
        End Property

    End Class

    Partial Public Class ParagraphFormat2
        Inherits TextFormatPart

        Friend Sub New(range As TextRange2)
            MyBase.New(range, "Paragraph.")
            Bullet = New BulletFormat2(range)
            TabStops = New TabStops2(range)
        End Sub

        Public ReadOnly Property Bullet As BulletFormat2
        Public ReadOnly Property TabStops As TabStops2

        Public Property Alignment As MsoParagraphAlignment
            Get
                Return Read("Alignment", MsoParagraphAlignment.msoAlignLeft, MsoParagraphAlignment.msoAlignMixed)
            End Get
            Set(value As MsoParagraphAlignment)
                Write("Alignment", value)
            End Set
        End Property

        Public Property IndentLevel As Integer
            Get
                Return Read("IndentLevel", 1, -2)
            End Get
            Set(value As Integer)
                Write("IndentLevel", value)
            End Set
        End Property

        Public Property LeftIndent As Single
            Get
                Return Read("LeftIndent", 0.0F, -2.0F)
            End Get
            Set(value As Single)
                Write("LeftIndent", value)
            End Set
        End Property

        Public Property FirstLineIndent As Single
            Get
                Return Read("FirstLineIndent", 0.0F, -2.0F)
            End Get
            Set(value As Single)
                Write("FirstLineIndent", value)
            End Set
        End Property

        Public Property SpaceBefore As Single
            Get
                Return Read("SpaceBefore", 0.0F, -2.0F)
            End Get
            Set(value As Single)
                Write("SpaceBefore", value)
            End Set
        End Property

        Public Property SpaceAfter As Single
            Get
                Return Read("SpaceAfter", 0.0F, -2.0F)
            End Get
            Set(value As Single)
                Write("SpaceAfter", value)
            End Set
        End Property

    End Class

    Partial Public Class BulletFormat2
        Inherits TextFormatPart

        Friend Sub New(range As TextRange2)
            MyBase.New(range, "Paragraph.Bullet.")
            Font = New Font2(range)
        End Sub

        ''' <summary>La police de la puce (celle du texte du paragraphe ici).</summary>
        Public ReadOnly Property Font As Font2

        Public Property Visible As MsoTriState
            Get
                Return Read("Visible", MsoTriState.msoFalse, MsoTriState.msoTriStateMixed)
            End Get
            Set(value As MsoTriState)
                Write("Visible", value)
            End Set
        End Property

        Public Property Character As Integer
            Get
                Return Read("Character", 8226, -2)
            End Get
            Set(value As Integer)
                Write("Character", value)
                Write("Type", MsoBulletType.msoBulletUnnumbered)
                Write("Visible", MsoTriState.msoTrue)
            End Set
        End Property

        Public Property Type As MsoBulletType
            Get
                Return Read("Type", MsoBulletType.msoBulletNone, MsoBulletType.msoBulletMixed)
            End Get
            Set(value As MsoBulletType)
                Write("Type", value)
            End Set
        End Property

    End Class

    ''' <summary>Les taquets de tabulation d'un paragraphe.</summary>
    Partial Public Class TabStops2
        Inherits TextFormatPart
        Implements IEnumerable

        Friend Sub New(range As TextRange2)
            MyBase.New(range, "Paragraph.")
        End Sub

        Private ReadOnly Property Stops As List(Of TabStop2)
            Get
                ' Office reads tab stops without changing anything, but this getter writes a fresh
                ' empty list over the whole range when its characters hold no list or differing
                ' lists. Even reading Count can therefore replace stops that were stored before.
                Dim list = Read(Of List(Of TabStop2))("TabStops", Nothing, Nothing)
                If list Is Nothing Then
                    list = New List(Of TabStop2)
                    Write("TabStops", list)
                End If
                Return list
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Stops.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As TabStop2
            Get
                Return Stops(CInt(index) - 1)
            End Get
        End Property

        Public Function Add(Type As MsoTabStopType, Position As Single) As TabStop2
            Dim stop2 As New TabStop2 With {.Type = Type, .Position = Position}
            Stops.Add(stop2)
            Stops.Sort(Function(a, b) a.Position.CompareTo(b.Position))
            Return stop2
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Stops.GetEnumerator()
        End Function
    End Class

    Partial Public Class TabStop2
        Public Property Type As MsoTabStopType = MsoTabStopType.msoTabStopLeft
        Public Property Position As Single
    End Class

    Partial Public Class FillFormat
        Inherits TextFormatPart

        Friend Sub New(range As TextRange2, prefix As String)
            MyBase.New(range, prefix)
            ForeColor = New ColorFormat(range, prefix & "ForeColor.")
            BackColor = New ColorFormat(range, prefix & "BackColor.")
        End Sub

        Public ReadOnly Property ForeColor As ColorFormat
        Public ReadOnly Property BackColor As ColorFormat

        Public Property Visible As MsoTriState
            Get
                Return Read("Visible", MsoTriState.msoTrue, MsoTriState.msoTriStateMixed)
            End Get
            Set(value As MsoTriState)
                Write("Visible", value)
            End Set
        End Property

        Public ReadOnly Property Type As MsoFillType
            Get
                Return Read("Type", MsoFillType.msoFillSolid, MsoFillType.msoFillMixed)
            End Get
        End Property

        ''' <summary>
        ''' Solid is this stub's only fill-changing method, whereas Office's FillFormat also offers
        ''' gradient, pattern, texture and picture fills.
        ''' </summary>
        Public Sub Solid()
            Write("Type", MsoFillType.msoFillSolid)
        End Sub

    End Class

    Partial Public Class ColorFormat
        Inherits TextFormatPart

        Friend Sub New(range As TextRange2, prefix As String)
            MyBase.New(range, prefix)
        End Sub

        Public Property RGB As Integer
            Get
                Return Read("RGB", 0, -2)
            End Get
            Set(value As Integer)
                Write("RGB", value)
                Write("Type", MsoColorType.msoColorTypeRGB)
                Write("ObjectThemeColor", MsoThemeColorIndex.msoNotThemeColor)
            End Set
        End Property

        Public Property ObjectThemeColor As MsoThemeColorIndex
            Get
                Return Read("ObjectThemeColor", MsoThemeColorIndex.msoNotThemeColor, MsoThemeColorIndex.msoThemeColorMixed)
            End Get
            Set(value As MsoThemeColorIndex)
                Write("ObjectThemeColor", value)
                Write("Type", MsoColorType.msoColorTypeScheme)
            End Set
        End Property

        Public ReadOnly Property Type As MsoColorType
            Get
                Return Read("Type", MsoColorType.msoColorTypeRGB, MsoColorType.msoColorTypeMixed)
            End Get
        End Property

    End Class

    Partial Public Class ShadowFormat
        Inherits TextFormatPart

        Friend Sub New(range As TextRange2, prefix As String)
            MyBase.New(range, prefix)
        End Sub

        Public Property Visible As MsoTriState
            Get
                Return Read("Visible", MsoTriState.msoFalse, MsoTriState.msoTriStateMixed)
            End Get
            Set(value As MsoTriState)
                Write("Visible", value)
            End Set
        End Property

        Public Property Style As MsoShadowStyle
            Get
                Return Read("Style", MsoShadowStyle.msoShadowStyleOuterShadow, MsoShadowStyle.msoShadowStyleMixed)
            End Get
            Set(value As MsoShadowStyle)
                Write("Style", value)
            End Set
        End Property

        Public Property OffsetX As Single
            Get
                Return Read("OffsetX", 0.0F, -2.0F)
            End Get
            Set(value As Single)
                Write("OffsetX", value)
            End Set
        End Property

        Public Property OffsetY As Single
            Get
                Return Read("OffsetY", 0.0F, -2.0F)
            End Get
            Set(value As Single)
                Write("OffsetY", value)
            End Set
        End Property

    End Class

    Partial Public Class LineFormat
        Inherits TextFormatPart

        Friend Sub New(range As TextRange2, prefix As String)
            MyBase.New(range, prefix)
            ForeColor = New ColorFormat(range, prefix & "ForeColor.")
        End Sub

        Public ReadOnly Property ForeColor As ColorFormat

        Public Property Visible As MsoTriState
            Get
                Return Read("Visible", MsoTriState.msoFalse, MsoTriState.msoTriStateMixed)
            End Get
            Set(value As MsoTriState)
                Write("Visible", value)
            End Set
        End Property

    End Class

    ''' <summary>La rotation en trois dimensions d'un texte.</summary>
    Partial Public Class ThreeDFormat
        Public Property RotationX As Single
        Public Property RotationY As Single
        Public Property RotationZ As Single
        Public Property PresetCamera As MsoPresetCamera = MsoPresetCamera.msoCameraOrthographicFront
        Public Property PresetLighting As MsoLightRigType = MsoLightRigType.msoLightRigThreePoint
        Public Property Visible As MsoTriState = MsoTriState.msoFalse
    End Class

End Namespace

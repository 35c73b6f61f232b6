' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint): the shapes of a
' slide, layout or master, with their text, formats, tables, groups and animations, in memory.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Class Shapes
        Inherits NodeList(Of Shape)

        Friend Sub New(ByVal owner As Node)
            MyBase.New(owner, "Shapes")
        End Sub

        Private Function NewShape(ByVal type As MsoShapeType, ByVal name As String, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single) As Shape
            Dim s As Shape = pioOwner.AddChild(Of Shape)("Shapes")
            Dim id As Integer = 1
            For Each x As Shape In Items
                id = Math.Max(id, x.Id + 1)
            Next
            s.Init(type, id, name & " " & id, left, top, width, height)
            Return s
        End Function

        Friend Function AddPlaceholder(ByVal type As PpPlaceholderType) As Shape
            Dim s As Shape = NewShape(MsoShapeType.msoPlaceholder, If(type = PpPlaceholderType.ppPlaceholderTitle, "Title", "Content Placeholder"), 50, If(type = PpPlaceholderType.ppPlaceholderTitle, 30, 150), 860, If(type = PpPlaceholderType.ppPlaceholderTitle, 100, 340))
            s.PlaceholderFormat.Type = type
            Return s
        End Function

        ''' <summary>A copy of a shape of another slide or layout (a new id, the same name).</summary>
        Friend Function AddCopy(ByVal source As Shape) As Shape
            Dim s As Shape = CType(source.CloneNode(), Shape)
            s.pioParent = pioOwner
            Items.Add(s)
            Dim id As Integer = 1
            For Each x As Shape In Items
                If x IsNot s Then id = Math.Max(id, x.Id + 1)
            Next
            s.SetId(id)
            Return s
        End Function

        Public ReadOnly Property Title As Shape
            Get
                Dim t As Shape = TitleShape()
                If t Is Nothing Then Throw New COMException("Shapes.Title : the slide has no title.")
                Return t
            End Get
        End Property

        Private Function TitleShape() As Shape
            For Each s As Shape In Items
                If s.Type = MsoShapeType.msoPlaceholder AndAlso (s.PlaceholderFormat.Type = PpPlaceholderType.ppPlaceholderTitle OrElse s.PlaceholderFormat.Type = PpPlaceholderType.ppPlaceholderCenterTitle) Then Return s
            Next
            Return Nothing
        End Function

        ''' <summary>The shapes of those 1-based indexes or names (all when none is given).</summary>
        Public Function Range(Optional ByVal Index As Object = Nothing) As ShapeRange
            If Index Is Nothing Then Return New ShapeRange(Items.Cast(Of Shape).ToArray())
            If TypeOf Index Is Array Then Return New ShapeRange(CType(Index, Array).Cast(Of Object).Select(Function(i) Item(i)).ToArray())
            Return New ShapeRange(Item(Index))
        End Function

    End Class

    Public Class Shape
        Inherits Node

        Private pioThreeD As ThreeDFormat

        Public ReadOnly Property ThreeD As ThreeDFormat
            Get
                If pioThreeD Is Nothing Then pioThreeD = New ThreeDFormat()
                Return pioThreeD
            End Get
        End Property

        Public ReadOnly Property MediaFormat As MediaFormat
            Get
                Return Part(Of MediaFormat)("MediaFormat")
            End Get
        End Property

        Public ReadOnly Property Chart As Chart
            Get
                Return Part(Of Chart)("Chart")
            End Get
        End Property

        Friend Sub Init(ByVal type As MsoShapeType, ByVal id As Integer, ByVal name As String, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single)
            SetValue("Type", type)
            SetValue("Id", id)
            SetValue("Name", name)
            SetValue("Left", left)
            SetValue("Top", top)
            SetValue("Width", width)
            SetValue("Height", height)
            SetValue("OriginalWidth", width)
            SetValue("OriginalHeight", height)
        End Sub

        Friend Sub SetId(ByVal id As Integer)
            SetValue("Id", id)
        End Sub

        Friend ReadOnly Property RegroupName As String
            Get
                Return GetValue(Of String)("RegroupName", "")
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Ancestor(Of Application)()
            End Get
        End Property

        Public ReadOnly Property Id As Integer
            Get
                Return GetValue(Of Integer)("Id")
            End Get
        End Property

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", "")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property

        Public ReadOnly Property Type As MsoShapeType
            Get
                Return GetValue(Of MsoShapeType)("Type", MsoShapeType.msoAutoShape)
            End Get
        End Property

        Public Property AutoShapeType As MsoAutoShapeType
            Get
                Return GetValue(Of MsoAutoShapeType)("AutoShapeType", MsoAutoShapeType.msoShapeRectangle)
            End Get
            Set(ByVal value As MsoAutoShapeType)
                SetValue("AutoShapeType", value)
            End Set
        End Property

        Public Property Left As Single
            Get
                Return GetValue(Of Single)("Left")
            End Get
            Set(ByVal value As Single)
                SetValue("Left", value)
            End Set
        End Property

        Public Property Top As Single
            Get
                Return GetValue(Of Single)("Top")
            End Get
            Set(ByVal value As Single)
                SetValue("Top", value)
            End Set
        End Property

        Public Property Width As Single
            Get
                Return GetValue(Of Single)("Width")
            End Get
            Set(ByVal value As Single)
                SetValue("Width", value)
            End Set
        End Property

        Public Property Height As Single
            Get
                Return GetValue(Of Single)("Height")
            End Get
            Set(ByVal value As Single)
                SetValue("Height", value)
            End Set
        End Property

        Public Property Rotation As Single
            Get
                Return GetValue(Of Single)("Rotation")
            End Get
            Set(ByVal value As Single)
                SetValue("Rotation", value)
            End Set
        End Property

        Public Property Visible As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("Visible", MsoTriState.msoTrue)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("Visible", value)
            End Set
        End Property

        Public ReadOnly Property HasTextFrame As MsoTriState
            Get
                ' Only pictures, tables and groups report no text frame in this stub. PowerPoint
                ' also reports msoFalse for other kinds of shape that cannot hold text, such as
                ' lines and media, so TextFrame is handed out here for shapes where PowerPoint
                ' would throw.
                Return If(Type = MsoShapeType.msoPicture OrElse Type = MsoShapeType.msoTable OrElse Type = MsoShapeType.msoGroup, MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
        End Property

        Public ReadOnly Property TextFrame As TextFrame
            Get
                If HasTextFrame = MsoTriState.msoFalse Then Throw New COMException("Shape.TextFrame : This type of shape cannot have text.")
                Return Part(Of TextFrame)("TextFrame")
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return Part(Of Tags)("Tags")
            End Get
        End Property

        Public ReadOnly Property Fill As FillFormat
            Get
                Return Part(Of FillFormat)("Fill")
            End Get
        End Property

        Public ReadOnly Property Line As LineFormat
            Get
                Return Part(Of LineFormat)("Line")
            End Get
        End Property

        Public ReadOnly Property PlaceholderFormat As PlaceholderFormat
            Get
                Return Part(Of PlaceholderFormat)("PlaceholderFormat")
            End Get
        End Property

        Public ReadOnly Property HasTable As MsoTriState
            Get
                Return If(Type = MsoShapeType.msoTable, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property Table As Table
            Get
                Return Part(Of Table)("Table")
            End Get
        End Property

        Public ReadOnly Property GroupItems As GroupShapes
            Get
                If Type <> MsoShapeType.msoGroup Then Throw New COMException("Shape.GroupItems : This member can only be accessed for a group.")
                Return New GroupShapes(Me)
            End Get
        End Property

        Public ReadOnly Property AnimationSettings As AnimationSettings
            Get
                Return Part(Of AnimationSettings)("AnimationSettings")
            End Get
        End Property

        Public ReadOnly Property ActionSettings As ActionSettings
            Get
                Return New ActionSettings(AddressOf Action)
            End Get
        End Property

        Friend Function Action(ByVal activation As PpMouseActivation) As ActionSetting
            Return Part(Of ActionSetting)("Action" & CInt(activation))
        End Function

        Public Sub Delete()
            pioParent.Children("Shapes").Remove(Me)
        End Sub

        ''' <summary>Selects the shape in the window of its presentation.</summary>
        Public Sub [Select](Optional ByVal Replace As MsoTriState = MsoTriState.msoTrue)
            Dim p As Presentation = Ancestor(Of Presentation)()
            If p Is Nothing OrElse p.Windows.Count = 0 Then Return
            Dim sel As Selection = p.Windows(1).Selection
            If Replace <> MsoTriState.msoFalse Then sel.Unselect()
            sel.pioShapes.Add(Me)
        End Sub


        Public ReadOnly Property Adjustments As Adjustments
            Get
                Return Part(Of Adjustments)("Adjustments")
            End Get
        End Property

        Public ReadOnly Property OLEFormat As OLEFormat
            Get
                Return Part(Of OLEFormat)("OLEFormat")
            End Get
        End Property

        Public ReadOnly Property HasChart As MsoTriState
            Get
                Return If(Type = MsoShapeType.msoChart, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property HasSmartArt As MsoTriState
            Get
                Return If(Type = MsoShapeType.msoSmartArt, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property MediaType As PpMediaType
            Get
                Return GetValue(Of PpMediaType)("MediaType", PpMediaType.ppMediaTypeOther)
            End Get
        End Property

        Public ReadOnly Property PictureFormat As PictureFormat
            Get
                Return Part(Of PictureFormat)("PictureFormat")
            End Get
        End Property

        ''' <summary>Scales the width by the factor, of the original width (relative) or of the current one.</summary>
        Public Sub ScaleWidth(ByVal Factor As Single, ByVal RelativeToOriginalSize As MsoTriState, Optional ByVal fScale As MsoScaleFrom = MsoScaleFrom.msoScaleFromTopLeft)
            ' The fScale argument is ignored, and Left never changes, so the shape always grows or
            ' shrinks from its top-left corner. PowerPoint moves the shape so that the middle or
            ' the bottom-right stays put when msoScaleFromMiddle or msoScaleFromBottomRight is
            ' given.
            Width = Factor * If(RelativeToOriginalSize = MsoTriState.msoTrue, GetValue(Of Single)("OriginalWidth", Width), Width)
        End Sub

        Public Sub ScaleHeight(ByVal Factor As Single, ByVal RelativeToOriginalSize As MsoTriState, Optional ByVal fScale As MsoScaleFrom = MsoScaleFrom.msoScaleFromTopLeft)
            ' As in ScaleWidth, fScale is ignored here and Top stays fixed, unlike PowerPoint,
            ' which keeps the middle or the bottom edge in place for the other MsoScaleFrom
            ' values.
            Height = Factor * If(RelativeToOriginalSize = MsoTriState.msoTrue, GetValue(Of Single)("OriginalHeight", Height), Height)
        End Sub

        ''' <summary>Splits the group: its shapes go back to the slide, and remember the group to regroup.</summary>
        Public Function Ungroup() As ShapeRange
            If Type <> MsoShapeType.msoGroup Then Throw New COMException("Shape.Ungroup : This member can only be accessed for a group.")
            Dim owner = pioParent.Children("Shapes")
            Dim items = Children("GroupItems").Cast(Of Shape).ToArray()
            Dim i As Integer = owner.IndexOf(Me)
            owner.Remove(Me)
            For Each s As Shape In items
                s.pioParent = pioParent
                s.SetValue("RegroupName", Name)
                owner.Insert(i, s)
                i += 1
            Next
            Return New ShapeRange(items)
        End Function

        ''' <summary>Applies the fill and line taken by PickUp.</summary>
        Public Sub Apply()
            ' Only the fill and the line of the picked-up shape are copied here. PowerPoint's
            ' Apply pastes all the formatting taken by PickUp onto the shape.
            If pioPicked Is Nothing Then Return
            For Each name As String In {"Fill", "Line"}
                Dim n As Node = pioPicked.PartCopy(name)
                If n IsNot Nothing Then SetPart(name, n)
            Next
        End Sub

        Private Shared pioPicked As Shape

        ''' <summary>The shape's text as Office's shared text object: the same text as TextFrame.</summary>
        Public ReadOnly Property TextFrame2 As TextFrame2
            Get
                If HasTextFrame = MsoTriState.msoFalse Then Throw New COMException("Shape.TextFrame2 : This type of shape cannot have text.")
                Return New TextFrame2(Part(Of TextFrame)("TextFrame"))
            End Get
        End Property

        Public ReadOnly Property SmartArt As SmartArt
            Get
                If HasSmartArt = MsoTriState.msoFalse Then Throw New COMException("Shape.SmartArt : This member can only be accessed for a SmartArt.")
                If pioSmartArt Is Nothing Then pioSmartArt = New SmartArt()
                Return pioSmartArt
            End Get
        End Property

        Private pioSmartArt As SmartArt

        Public ReadOnly Property TextEffect As TextEffectFormat
            Get
                Return Part(Of TextEffectFormat)("TextEffect")
            End Get
        End Property

        Public Property ShapeStyle As MsoShapeStyleIndex
            Get
                Return GetValue(Of MsoShapeStyleIndex)("ShapeStyle", MsoShapeStyleIndex.msoShapeStyleNotAPreset)
            End Get
            Set(ByVal value As MsoShapeStyleIndex)
                SetValue("ShapeStyle", value)
            End Set
        End Property
    End Class

    ''' <summary>Some shapes; what is read of it is read of the first.</summary>
    Public Class ShapeRange
        Implements IEnumerable

        Private ReadOnly pioShapes As Shape()

        Friend Sub New(ByVal ParamArray shapes As Shape())
            pioShapes = shapes
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioShapes.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Shape
            Get
                ' A name that matches no shape raises InvalidOperationException from First, and an
                ' index outside 1 to Count raises IndexOutOfRangeException. PowerPoint raises a
                ' COM error in both cases.
                If TypeOf Index Is String Then Return pioShapes.First(Function(s) s.Name = CStr(Index))
                Return pioShapes(CInt(Index) - 1)
            End Get
        End Property

        Private ReadOnly Property First As Shape
            Get
                ' Members such as Name, Id and TextFrame give the first shape's value even when
                ' the range holds several shapes. PowerPoint raises an error for members that need
                ' a range of a single shape.
                If pioShapes.Length = 0 Then Throw New COMException("ShapeRange : the range holds no shape.")
                Return pioShapes(0)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return First.Name
            End Get
        End Property

        Public ReadOnly Property Type As MsoShapeType
            Get
                Return First.Type
            End Get
        End Property

        Public ReadOnly Property Id As Integer
            Get
                Return First.Id
            End Get
        End Property

        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return First.TextFrame
            End Get
        End Property

        Public ReadOnly Property HasTextFrame As MsoTriState
            Get
                Return First.HasTextFrame
            End Get
        End Property

        Public ReadOnly Property Fill As FillFormat
            Get
                Return First.Fill
            End Get
        End Property

        Public ReadOnly Property Line As LineFormat
            Get
                Return First.Line
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return First.Tags
            End Get
        End Property

        Public ReadOnly Property GroupItems As GroupShapes
            Get
                Return First.GroupItems
            End Get
        End Property

        ''' <summary>Groups the shapes of the range into one group shape.</summary>
        Public Function Group() As Shape
            ' This stub groups a range of a single shape as readily as several. PowerPoint refuses
            ' to group fewer than two shapes. The group is always added to the first shape's
            ' owner, without checking that the other shapes belong to it.
            Dim owner As Node = First.pioParent
            Dim g As Shape = owner.AddChild(Of Shape)("Shapes")
            Dim id As Integer = owner.Children("Shapes").Cast(Of Shape).Max(Function(s) s.Id) + 1
            g.Init(MsoShapeType.msoGroup, id, "Group " & id, pioShapes.Min(Function(s) s.Left), pioShapes.Min(Function(s) s.Top), pioShapes.Max(Function(s) s.Left + s.Width) - pioShapes.Min(Function(s) s.Left), pioShapes.Max(Function(s) s.Top + s.Height) - pioShapes.Min(Function(s) s.Top))
            For Each s As Shape In pioShapes
                owner.Children("Shapes").Remove(s)
                s.pioParent = g
                g.Children("GroupItems").Add(s)
            Next
            Return g
        End Function

        Public Sub Delete()
            For Each s As Shape In pioShapes
                s.Delete()
            Next
        End Sub

        Public Sub [Select](Optional ByVal Replace As MsoTriState = MsoTriState.msoTrue)
            For Each s As Shape In pioShapes
                s.Select(If(s Is pioShapes(0), Replace, MsoTriState.msoFalse))
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioShapes.GetEnumerator()
        End Function


        ''' <summary>Groups again the shapes of an ungrouped group, under the group's name.</summary>
        Public Function Regroup() As Shape
            Dim name As String = pioShapes(0).RegroupName
            Dim g As Shape = Group()
            If name <> "" Then g.Name = name
            Return g
        End Function

        Public Sub Apply()
            For Each s As Shape In pioShapes
                s.Apply()
            Next
        End Sub

    End Class

    Public Class GroupShapes
        Inherits NodeList(Of Shape)

        Friend Sub New(ByVal group As Shape)
            MyBase.New(group, "GroupItems")
        End Sub
    End Class

    Public Class PlaceholderFormat
        Inherits Node

        Public Property Type As PpPlaceholderType
            Get
                Return GetValue(Of PpPlaceholderType)("Type", PpPlaceholderType.ppPlaceholderObject)
            End Get
            Friend Set(ByVal value As PpPlaceholderType)
                SetValue("Type", value)
            End Set
        End Property
    End Class

End Namespace

Namespace Global.Microsoft.Office.Interop.PowerPoint

    ''' <summary>The adjustment values of an autoshape (1-based).</summary>
    Public Class Adjustments
        Inherits Node

        Public ReadOnly Property Count As Integer
            Get
                ' The count is 1 unless it has been stored, whatever the autoshape type.
                ' PowerPoint gives the number of adjustment handles the shape's type really has,
                ' which can be zero.
                Return GetValue(Of Integer)("Count", 1)
            End Get
        End Property

        Default Public Property Item(ByVal Index As Integer) As Single
            Get
                ' Every adjustment that has not been set reads as 0.25, for any index and any
                ' shape type. In PowerPoint the default values depend on the autoshape, and an
                ' index beyond Count raises an error.
                Return GetValue(Of Single)("Item" & Index, 0.25F)
            End Get
            Set(ByVal value As Single)
                SetValue("Item" & Index, value)
            End Set
        End Property
    End Class

    Public Class OLEFormat
        Inherits Node

        Public Property ProgID As String
            Get
                Return GetValue(Of String)("ProgID", "")
            End Get
            Set(ByVal value As String)
                SetValue("ProgID", value)
            End Set
        End Property
    End Class

    Public Class PictureFormat
        Inherits Node

        Public Property ColorType As MsoPictureColorType
            Get
                Return GetValue(Of MsoPictureColorType)("ColorType", MsoPictureColorType.msoPictureAutomatic)
            End Get
            Set(ByVal value As MsoPictureColorType)
                SetValue("ColorType", value)
            End Set
        End Property

        Public Property TransparencyColor As Integer
            Get
                Return GetValue(Of Integer)("TransparencyColor", 0)
            End Get
            Set(ByVal value As Integer)
                SetValue("TransparencyColor", value)
            End Set
        End Property

        Public Property CropTop As Single
            Get
                Return GetValue(Of Single)("CropTop", 0)
            End Get
            Set(ByVal value As Single)
                SetValue("CropTop", value)
            End Set
        End Property

        Public ReadOnly Property Crop As Crop
            Get
                If pioCrop Is Nothing Then
                    Dim s As Shape = CType(pioParent, Shape)
                    pioCrop = New Crop() With {.PictureWidth = s.GetValue(Of Single)("OriginalWidth", s.Width), .PictureHeight = s.GetValue(Of Single)("OriginalHeight", s.Height)}
                End If
                Return pioCrop
            End Get
        End Property

        Private pioCrop As Crop
    End Class

End Namespace

Namespace Global.Microsoft.Office.Interop.PowerPoint

    ''' <summary>The text effect of a WordArt shape.</summary>
    Public Class TextEffectFormat
        Inherits Node

        Public Property PresetTextEffect As MsoPresetTextEffect
            Get
                Return GetValue(Of MsoPresetTextEffect)("PresetTextEffect", MsoPresetTextEffect.msoTextEffect1)
            End Get
            Set(ByVal value As MsoPresetTextEffect)
                SetValue("PresetTextEffect", value)
            End Set
        End Property

        Public Property Text As String
            Get
                Dim frame As TextFrame = CType(pioParent, Shape).TextFrame
                Return frame.TextRange.Text
            End Get
            Set(ByVal value As String)
                CType(pioParent, Shape).TextFrame.TextRange.Text = value
            End Set
        End Property
    End Class

End Namespace

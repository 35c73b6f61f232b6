' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint): fills and lines,
' tables, the slide's transition and animations, and the shapes' actions, in memory.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Class FillFormat
        Inherits TextFormat

        Public Property GradientDegree As Single
            Get
                Return GetValue(Of Single)("GradientDegree", 0)
            End Get
            Set(ByVal value As Single)
                SetValue("GradientDegree", value)
            End Set
        End Property

        Public Property Type As MsoFillType
            Get
                Return GetValue(Of MsoFillType)("Type", MsoFillType.msoFillSolid)
            End Get
            Set(ByVal value As MsoFillType)
                SetValue("Type", value)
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

        Public Property Transparency As Single
            Get
                Return GetValue(Of Single)("Transparency")
            End Get
            Set(ByVal value As Single)
                SetValue("Transparency", value)
            End Set
        End Property

        Public ReadOnly Property ForeColor As ColorFormat
            Get
                Return New ColorFormat(Me, "ForeColor")
            End Get
        End Property

        Public ReadOnly Property BackColor As ColorFormat
            Get
                Return New ColorFormat(Me, "BackColor")
            End Get
        End Property

        Public Property GradientColorType As MsoGradientColorType
            Get
                Return GetValue(Of MsoGradientColorType)("GradientColorType", MsoGradientColorType.msoGradientColorMixed)
            End Get
            Friend Set(ByVal value As MsoGradientColorType)
                SetValue("GradientColorType", value)
            End Set
        End Property

        Public Sub Solid()
            Type = MsoFillType.msoFillSolid
            Visible = MsoTriState.msoTrue
        End Sub

        ''' <summary>The stops of a gradient fill (none until the fill is a gradient).</summary>
        Public ReadOnly Property GradientStops As GradientStops
            Get
                If pioStops Is Nothing Then pioStops = New GradientStops()
                Return pioStops
            End Get
        End Property

        Private pioStops As GradientStops
    End Class

    Public Class LineFormat
        Inherits TextFormat

        Public Property Visible As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("Visible", MsoTriState.msoTrue)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("Visible", value)
            End Set
        End Property

        Public Property Weight As Single
            Get
                Return GetValue(Of Single)("Weight", 0.75F)
            End Get
            Set(ByVal value As Single)
                SetValue("Weight", value)
            End Set
        End Property

        Public Property Transparency As Single
            Get
                Return GetValue(Of Single)("Transparency")
            End Get
            Set(ByVal value As Single)
                SetValue("Transparency", value)
            End Set
        End Property

        Public Property DashStyle As MsoLineDashStyle
            Get
                Return GetValue(Of MsoLineDashStyle)("DashStyle", MsoLineDashStyle.msoLineSolid)
            End Get
            Set(ByVal value As MsoLineDashStyle)
                SetValue("DashStyle", value)
            End Set
        End Property

        Public Property Style As MsoLineStyle
            Get
                Return GetValue(Of MsoLineStyle)("Style", MsoLineStyle.msoLineSingle)
            End Get
            Set(ByVal value As MsoLineStyle)
                SetValue("Style", value)
            End Set
        End Property

        Public ReadOnly Property ForeColor As ColorFormat
            Get
                Return New ColorFormat(Me, "ForeColor")
            End Get
        End Property
    End Class

    Public Class Table
        Inherits Node

        Public ReadOnly Property Style As TableStyle
            Get
                Return Part(Of TableStyle)("Style")
            End Get
        End Property

        Friend Sub Init(ByVal rows As Integer, ByVal columns As Integer)
            For r As Integer = 1 To rows
                Dim row As Row = AddChild(Of Row)("Rows")
                For c As Integer = 1 To columns
                    row.AddChild(Of Cell)("Cells")
                Next
            Next
            For c As Integer = 1 To columns
                AddChild(Of Column)("Columns")
            Next
        End Sub

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Me)
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(Me)
            End Get
        End Property

        Public Function Cell(ByVal Row As Integer, ByVal Column As Integer) As Cell
            Return CType(Rows(Row).Children("Cells")(Column - 1), Cell)
        End Function
    End Class

    Public Class Rows
        Inherits NodeList(Of Row)

        Friend Sub New(ByVal t As Table)
            MyBase.New(t, "Rows")
        End Sub

        Public Function Add(Optional ByVal BeforeRow As Integer = -1) As Row
            Dim r As Row = pioOwner.AddChild(Of Row)("Rows", If(BeforeRow < 1, -1, BeforeRow - 1))
            For c As Integer = 1 To pioOwner.Children("Columns").Count
                r.AddChild(Of Cell)("Cells")
            Next
            Return r
        End Function
    End Class

    Public Class Columns
        Inherits NodeList(Of Column)

        Friend Sub New(ByVal t As Table)
            MyBase.New(t, "Columns")
        End Sub

        Public Function Add(Optional ByVal BeforeColumn As Integer = -1) As Column
            Dim i As Integer = If(BeforeColumn < 1, -1, BeforeColumn - 1)
            For Each r As Row In pioOwner.Children("Rows")
                r.AddChild(Of Cell)("Cells", i)
            Next
            Return pioOwner.AddChild(Of Column)("Columns", i)
        End Function
    End Class

    Public Class Row
        Inherits Node

        Public ReadOnly Property Cells As CellRange
            Get
                Return New CellRange(Me, "Cells")
            End Get
        End Property

        Public Property Height As Single
            Get
                Return GetValue(Of Single)("Height", 20)
            End Get
            Set(ByVal value As Single)
                SetValue("Height", value)
            End Set
        End Property

        Public Sub Delete()
            pioParent.Children("Rows").Remove(Me)
        End Sub
    End Class

    Public Class Column
        Inherits Node

        Public ReadOnly Property Cells As CellRange
            Get
                Dim t As Table = CType(pioParent, Table)
                Dim i As Integer = t.Children("Columns").IndexOf(Me)
                Dim l As New List(Of Cell)
                For Each r As Row In t.Children("Rows")
                    l.Add(CType(r.Children("Cells")(i), Cell))
                Next
                Return New CellRange(l)
            End Get
        End Property

        Public Property Width As Single
            Get
                Return GetValue(Of Single)("Width", 100)
            End Get
            Set(ByVal value As Single)
                SetValue("Width", value)
            End Set
        End Property

        Public Sub Delete()
            Dim t As Table = CType(pioParent, Table)
            Dim i As Integer = t.Children("Columns").IndexOf(Me)
            For Each r As Row In t.Children("Rows")
                r.Children("Cells").RemoveAt(i)
            Next
            t.Children("Columns").Remove(Me)
        End Sub
    End Class

    Public Class CellRange
        Implements IEnumerable

        Private ReadOnly pioCells As List(Of Cell)

        Friend Sub New(ByVal row As Row, ByVal name As String)
            pioCells = row.Children(name).Cast(Of Cell).ToList()
        End Sub

        Friend Sub New(ByVal cells As List(Of Cell))
            pioCells = cells
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioCells.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Cell
            Get
                Return pioCells(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioCells.GetEnumerator()
        End Function
    End Class

    Public Class Cell
        Inherits Node

        ''' <summary>The cell's shape, which holds its text.</summary>
        Public ReadOnly Property Shape As Shape
            Get
                Return Part(Of Shape)("Shape")
            End Get
        End Property

    End Class

    Public Class SlideShowTransition
        Inherits Node

        Public Property EntryEffect As PpEntryEffect
            Get
                Return GetValue(Of PpEntryEffect)("EntryEffect", PpEntryEffect.ppEffectNone)
            End Get
            Set(ByVal value As PpEntryEffect)
                SetValue("EntryEffect", value)
            End Set
        End Property

        Public Property Hidden As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("Hidden", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("Hidden", value)
            End Set
        End Property

        Public Property AdvanceOnTime As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("AdvanceOnTime", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("AdvanceOnTime", value)
            End Set
        End Property

        Public Property AdvanceTime As Single
            Get
                Return GetValue(Of Single)("AdvanceTime", 0)
            End Get
            Set(ByVal value As Single)
                SetValue("AdvanceTime", value)
            End Set
        End Property

        Public ReadOnly Property SoundEffect As SoundEffect
            Get
                Return Part(Of SoundEffect)("SoundEffect")
            End Get
        End Property
    End Class

    Public Class SoundEffect
        Inherits Node

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", "")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
                SetValue("Type", PpSoundEffectType.ppSoundFile)
            End Set
        End Property

        Public Property Type As PpSoundEffectType
            Get
                Return GetValue(Of PpSoundEffectType)("Type", PpSoundEffectType.ppSoundNone)
            End Get
            Set(ByVal value As PpSoundEffectType)
                SetValue("Type", value)
            End Set
        End Property

    End Class

    Public Class AnimationSettings
        Inherits Node

        Public Property EntryEffect As PpEntryEffect
            Get
                Return GetValue(Of PpEntryEffect)("EntryEffect", PpEntryEffect.ppEffectNone)
            End Get
            Set(ByVal value As PpEntryEffect)
                SetValue("EntryEffect", value)
            End Set
        End Property

        Public Property AfterEffect As PpAfterEffect
            Get
                Return GetValue(Of PpAfterEffect)("AfterEffect", PpAfterEffect.ppAfterEffectNothing)
            End Get
            Set(ByVal value As PpAfterEffect)
                SetValue("AfterEffect", value)
            End Set
        End Property

        Public Property TextLevelEffect As PpTextLevelEffect
            Get
                Return GetValue(Of PpTextLevelEffect)("TextLevelEffect", PpTextLevelEffect.ppAnimateByAllLevels)
            End Get
            Set(ByVal value As PpTextLevelEffect)
                SetValue("TextLevelEffect", value)
            End Set
        End Property

        Public Property TextUnitEffect As PpTextUnitEffect
            Get
                Return GetValue(Of PpTextUnitEffect)("TextUnitEffect", PpTextUnitEffect.ppAnimateByParagraph)
            End Get
            Set(ByVal value As PpTextUnitEffect)
                SetValue("TextUnitEffect", value)
            End Set
        End Property

        Public Property AdvanceMode As PpAdvanceMode
            Get
                Return GetValue(Of PpAdvanceMode)("AdvanceMode", PpAdvanceMode.ppAdvanceOnClick)
            End Get
            Set(ByVal value As PpAdvanceMode)
                SetValue("AdvanceMode", value)
            End Set
        End Property

        Public Property AdvanceTime As Single
            Get
                Return GetValue(Of Single)("AdvanceTime", 0)
            End Get
            Set(ByVal value As Single)
                SetValue("AdvanceTime", value)
            End Set
        End Property

        Public ReadOnly Property PlaySettings As PlaySettings
            Get
                Return Part(Of PlaySettings)("PlaySettings")
            End Get
        End Property

        Public ReadOnly Property SoundEffect As SoundEffect
            Get
                Return Part(Of SoundEffect)("SoundEffect")
            End Get
        End Property

        Public Property AnimateTextInReverse As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("AnimateTextInReverse", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("AnimateTextInReverse", value)
            End Set
        End Property
    End Class

    Public Class PlaySettings
        Inherits Node

        Public Property PlayOnEntry As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("PlayOnEntry", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("PlayOnEntry", value)
            End Set
        End Property

        Public Property StopAfterSlides As Integer
            Get
                Return GetValue(Of Integer)("StopAfterSlides", 1)
            End Get
            Set(ByVal value As Integer)
                SetValue("StopAfterSlides", value)
            End Set
        End Property
    End Class

    Public Class TimeLine
        Inherits Node

        Public ReadOnly Property MainSequence As Sequence
            Get
                Return New Sequence(Part(Of SequenceNode)("MainSequence"))
            End Get
        End Property
    End Class

    ''' <summary>The animation effects of a slide, in their order.</summary>
    Public Class Sequence
        Inherits NodeList(Of Effect)

        ''' <summary>
        ''' Sequence declares no members of its own here. PowerPoint's Sequence also has AddEffect,
        ''' FindFirstAnimationFor and others for building a slide's animations.
        ''' </summary>
        Friend Sub New(ByVal node As SequenceNode)
            MyBase.New(node, "Effects")
        End Sub

    End Class

    Public Class SequenceNode
        Inherits Node
    End Class

    Public Class Effect
        Inherits Node

        Friend Sub Init(ByVal shape As Shape, ByVal type As MsoAnimEffect, ByVal trigger As MsoAnimTriggerType)
            SetValue("ShapeId", shape.Id)
            SetValue("EffectType", type)
            Timing.TriggerType = trigger
        End Sub

        ''' <summary>The shape the effect animates (found by its id on the effect's slide).</summary>
        Public ReadOnly Property Shape As Shape
            Get
                Dim s As Slide = Ancestor(Of Slide)()
                Dim id As Integer = GetValue(Of Integer)("ShapeId")
                If s Is Nothing Then Return Nothing
                For Each sh As Shape In s.Shapes
                    If sh.Id = id Then Return sh
                Next
                Return Nothing
            End Get
        End Property

        Public Property EffectType As MsoAnimEffect
            Get
                Return GetValue(Of MsoAnimEffect)("EffectType", MsoAnimEffect.msoAnimEffectAppear)
            End Get
            Set(ByVal value As MsoAnimEffect)
                SetValue("EffectType", value)
            End Set
        End Property

        Public Property [Exit] As MsoTriState
            Get
                Return GetValue(Of MsoTriState)("Exit", MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                SetValue("Exit", value)
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return pioParent.Children("Effects").IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Timing As Timing
            Get
                Return Part(Of Timing)("Timing")
            End Get
        End Property

        Public Sub Delete()
            pioParent.Children("Effects").Remove(Me)
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Dim s As Shape = Shape
                Return If(s Is Nothing, "", s.Name)
            End Get
        End Property

        Public ReadOnly Property EffectInformation As EffectInformation
            Get
                Return New EffectInformation(Me)
            End Get
        End Property

        Friend Property AfterEffect As MsoAnimAfterEffect
            Get
                Return GetValue(Of MsoAnimAfterEffect)("AfterEffect", MsoAnimAfterEffect.msoAnimAfterEffectNone)
            End Get
            Set(ByVal value As MsoAnimAfterEffect)
                SetValue("AfterEffect", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Only the trigger and its delay are kept here. PowerPoint's Timing also has Duration, Speed,
    ''' RepeatCount and more.
    ''' </summary>
    Public Class Timing
        Inherits Node

        Public Property TriggerType As MsoAnimTriggerType
            Get
                Return GetValue(Of MsoAnimTriggerType)("TriggerType", MsoAnimTriggerType.msoAnimTriggerOnPageClick)
            End Get
            Set(ByVal value As MsoAnimTriggerType)
                SetValue("TriggerType", value)
            End Set
        End Property

        Public Property TriggerDelayTime As Single
            Get
                Return GetValue(Of Single)("TriggerDelayTime", 0)
            End Get
            Set(ByVal value As Single)
                SetValue("TriggerDelayTime", value)
            End Set
        End Property
    End Class

    ''' <summary>The click and mouse-over actions of a shape or of a text range.</summary>
    Public Class ActionSettings
        Private ReadOnly pioAction As Func(Of PpMouseActivation, ActionSetting)

        Friend Sub New(ByVal action As Func(Of PpMouseActivation, ActionSetting))
            pioAction = action
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As PpMouseActivation) As ActionSetting
            Get
                Return pioAction(Index)
            End Get
        End Property
    End Class

    Public Class ActionSetting
        Inherits Node

        Public Property Action As PpActionType
            Get
                Return GetValue(Of PpActionType)("Action", PpActionType.ppActionNone)
            End Get
            Set(ByVal value As PpActionType)
                SetValue("Action", value)
            End Set
        End Property

        Public ReadOnly Property Hyperlink As Hyperlink
            Get
                Return Part(Of Hyperlink)("Hyperlink")
            End Get
        End Property

        Public ReadOnly Property SoundEffect As SoundEffect
            Get
                Return Part(Of SoundEffect)("SoundEffect")
            End Get
        End Property
    End Class

    Public Class Hyperlink
        Inherits Node

        Public Property Address As String
            Get
                Return GetValue(Of String)("Address", "")
            End Get
            Set(ByVal value As String)
                SetValue("Address", value)
            End Set
        End Property

        Public Property SubAddress As String
            Get
                Return GetValue(Of String)("SubAddress", "")
            End Get
            Set(ByVal value As String)
                SetValue("SubAddress", value)
            End Set
        End Property

        ''' <summary>A link on text (its action held by a run of the text) or on a whole shape.</summary>
        Public Property Type As MsoHyperlinkType
            Get
                Return GetValue(Of MsoHyperlinkType)("Type", If(pioParent IsNot Nothing AndAlso TypeOf pioParent.pioParent Is TextFormat, MsoHyperlinkType.msoHyperlinkRange, MsoHyperlinkType.msoHyperlinkShape))
            End Get
            Set(ByVal value As MsoHyperlinkType)
                SetValue("Type", value)
            End Set
        End Property

        ''' <summary>The linked text, as Slide.Hyperlinks found it, for a link on text.</summary>
        Friend pioRangeText As String

        Public Property TextToDisplay As String
            Get
                Return GetValue(Of String)("TextToDisplay", If(pioRangeText, ""))
            End Get
            Set(ByVal value As String)
                SetValue("TextToDisplay", value)
            End Set
        End Property
    End Class

End Namespace

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Class EffectInformation
        Private ReadOnly pioEffect As Effect

        Friend Sub New(ByVal e As Effect)
            pioEffect = e
        End Sub

        Public ReadOnly Property AfterEffect As MsoAnimAfterEffect
            Get
                Return pioEffect.AfterEffect
            End Get
        End Property
    End Class

    ''' <summary>The trimming of a sound or video (milliseconds).</summary>
    Public Class MediaFormat
        Inherits Node

        Public Property StartPoint As Integer
            Get
                Return GetValue(Of Integer)("StartPoint", 0)
            End Get
            Set(ByVal value As Integer)
                SetValue("StartPoint", value)
            End Set
        End Property

        ''' <summary>
        ''' EndPoint reads 0 until it is set. In PowerPoint, an untrimmed EndPoint equals the
        ''' media's length in milliseconds.
        ''' </summary>
        Public Property EndPoint As Integer
            Get
                Return GetValue(Of Integer)("EndPoint", 0)
            End Get
            Set(ByVal value As Integer)
                SetValue("EndPoint", value)
            End Set
        End Property
    End Class

    Public Class Chart
        Inherits Node

        Public Property ChartStyle As Object
            Get
                Return GetValue(Of Object)("ChartStyle", 201)
            End Get
            Set(ByVal value As Object)
                SetValue("ChartStyle", value)
            End Set
        End Property
    End Class

    Public Class TableStyle
        Inherits Node

        Public Property Name As String
            Get
                Return GetValue(Of String)("Name", "Medium Style 2 - Accent 1")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property
    End Class

End Namespace

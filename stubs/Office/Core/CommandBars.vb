' Stand-in for Office's shared object model (Microsoft.Office.Core): the command bars and the ribbon's
' commands. What a command does belongs to the application that owns the bars: the application
' stand-in hands itself in as the bars' Owner (ICommandBarsOwner).
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Core

    ''' <summary>L'application qui possède les barres : elle exécute les commandes et en donne l'état.</summary>
    Public Interface ICommandBarsOwner
        Sub ExecuteMso(idMso As String)
        Function GetPressedMso(idMso As String) As Boolean
        Function GetEnabledMso(idMso As String) As Boolean
        Sub ExecuteControl(control As CommandBarControl)
    End Interface

    Partial Public Class _CommandBars
        Implements IEnumerable

        Private ReadOnly bars As New List(Of CommandBar)

        Public Sub New()
        End Sub

        Public Sub New(owner As ICommandBarsOwner)
            Me.Owner = owner
        End Sub

        ''' <summary>L'application qui possède les barres (posée par l'application stand-in).</summary>
        Public Property Owner As ICommandBarsOwner

        Public Sub ExecuteMso(idMso As String)
            OwnerOf(idMso).ExecuteMso(idMso)
        End Sub

        Public Function GetPressedMso(idMso As String) As Boolean
            Return OwnerOf(idMso).GetPressedMso(idMso)
        End Function

        Public Function GetEnabledMso(idMso As String) As Boolean
            Return OwnerOf(idMso).GetEnabledMso(idMso)
        End Function

        ' Sans application, aucune commande n'existe : Office répond ainsi pour un idMso inconnu.
        Private Function OwnerOf(idMso As String) As ICommandBarsOwner
            If Owner Is Nothing Then Throw New COMException("The control '" & idMso & "' is not available.", &H80004005)
            Return Owner
        End Function

        ''' <summary>Une barre par son numéro (base 1) ou son nom. Les barres intégrées d'Office existent toutes :
        ''' une barre nommée pour la première fois est créée, masquée.</summary>
        Default Public ReadOnly Property Item(index As Object) As CommandBar
            Get
                If TypeOf index Is String Then
                    Dim bar = bars.Find(Function(b) String.Equals(b.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                    ' Office raises an error for a bar name it doesn't know, but this stub never
                    ' fails here, so a mistyped name silently gives a new, empty, hidden bar.
                    If bar Is Nothing Then bar = Add(CStr(index))
                    Return bar
                End If
                Return bars(CInt(index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return bars.Count
            End Get
        End Property

        Public Function Add(Optional Name As Object = Nothing, Optional Position As Object = Nothing, Optional MenuBar As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBar
            ' Position, MenuBar and Temporary are ignored. A name already in use is added a second
            ' time, where Office refuses a duplicate bar name.
            Dim bar As New CommandBar(Me, If(TypeOf Name Is String, CStr(Name), "Custom " & (bars.Count + 1)))
            bars.Add(bar)
            Return bar
        End Function

        ''' <summary>Le premier contrôle des barres qui répond aux critères donnés, ou Nothing.</summary>
        Public Function FindControl(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing) As CommandBarControl
            For Each bar In bars
                Dim found = bar.FindControl(Type, Id, Tag, Visible, True)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return bars.GetEnumerator()
        End Function

    End Class

    Partial Public Class CommandBars
        Inherits _CommandBars

        Public Sub New()
        End Sub

        Public Sub New(owner As ICommandBarsOwner)
            MyBase.New(owner)
        End Sub
    End Class

    Partial Public Class CommandBar

        Friend Sub New(parent As _CommandBars, name As String)
            Me.Parent = parent
            Me.Name = name
            Controls = New CommandBarControls(Me)
        End Sub

        Public ReadOnly Property Parent As _CommandBars
        Public Property Name As String
        Public Property Visible As Boolean
        Public Property Enabled As Boolean = True
        Public ReadOnly Property Controls As CommandBarControls

        Public Function FindControl(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing, Optional Recursive As Object = Nothing) As CommandBarControl
            Return Controls.Find(Type, Id, Tag, Visible, Given(Recursive) AndAlso CBool(Recursive))
        End Function

        ' Un argument laissé de côté (Nothing ou Type.Missing) ne filtre pas.
        Friend Shared Function Given(value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not TypeOf value Is System.Reflection.Missing
        End Function

    End Class

    Partial Public Class CommandBarControls
        Implements IEnumerable

        Private ReadOnly items As New List(Of CommandBarControl)

        Friend Sub New(bar As CommandBar)
            Me.Bar = bar
        End Sub

        Friend Property Bar As CommandBar

        Default Public ReadOnly Property Item(index As Object) As CommandBarControl
            Get
                ' A caption that no control has gives Nothing here, where Office raises an error.
                If TypeOf index Is String Then Return items.Find(Function(c) String.Equals(c.Caption, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return items(CInt(index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function Add(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Parameter As Object = Nothing, Optional Before As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBarControl
            ' Parameter, Before and Temporary are ignored, so the control always goes last. An Id
            ' sets only the number and leaves Caption empty, where Office would copy the built-in
            ' control's caption.
            Dim kind = If(CommandBar.Given(Type), CType(Type, MsoControlType), MsoControlType.msoControlButton)
            Dim control As CommandBarControl = If(kind = MsoControlType.msoControlPopup, New CommandBarPopup(), New CommandBarControl())
            control.Bar = Bar
            If TypeOf control Is CommandBarPopup Then DirectCast(control, CommandBarPopup).Controls.Bar = Bar
            control.Type = kind
            If CommandBar.Given(Id) Then control.Id = CInt(Id)
            items.Add(control)
            Return control
        End Function

        Friend Function Find(type As Object, id As Object, tag As Object, visible As Object, recursive As Boolean) As CommandBarControl
            For Each c In items
                If (Not CommandBar.Given(type) OrElse c.Type = CType(type, MsoControlType)) AndAlso
                   (Not CommandBar.Given(id) OrElse c.Id = CInt(id)) AndAlso
                   (Not CommandBar.Given(tag) OrElse c.Tag = CStr(tag)) AndAlso
                   (Not CommandBar.Given(visible) OrElse c.Visible = CBool(visible)) Then Return c
                If recursive AndAlso TypeOf c Is CommandBarPopup Then
                    Dim inner = DirectCast(c, CommandBarPopup).Controls.Find(type, id, tag, visible, True)
                    If inner IsNot Nothing Then Return inner
                End If
            Next
            Return Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function

    End Class

    Partial Public Class CommandBarControl

        Friend Property Bar As CommandBar
        Public Property Id As Integer = 1
        Public Property Type As MsoControlType
        Public Property Caption As String = ""
        Public Property Tag As String = ""
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True

        ''' <summary>Exécute le contrôle dans l'application qui possède la barre.</summary>
        Public Sub Execute()
            Dim owner = If(Bar Is Nothing, Nothing, Bar.Parent.Owner)
            If owner Is Nothing OrElse Not Enabled Then Throw New COMException("The control '" & Caption & "' can't be run.", &H80004005)
            owner.ExecuteControl(Me)
        End Sub

    End Class

    Partial Public Class CommandBarPopup
        Inherits CommandBarControl

        Public Sub New()
            Controls = New CommandBarControls(Nothing)
        End Sub

        Public ReadOnly Property Controls As CommandBarControls
    End Class

End Namespace

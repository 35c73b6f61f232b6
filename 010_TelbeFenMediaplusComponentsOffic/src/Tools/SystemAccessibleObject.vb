Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Collections.Generic

Imports Accessibility

Namespace Tools


    ''' <summary>
    ''' Wraps an IAccessible together with a child ID. A nonzero ID marks a simple element reached
    ''' through its parent's IAccessible; zero means the IAccessible is the element itself.
    ''' </summary>
    Public Class SystemAccessibleObject

#Region "Structure"

        ''' <summary>
        ''' The IAccessible for this element.
        ''' </summary>
        Private iacc As IAccessible

        ''' <summary> 
        ''' The ID of the child repesented by this object. Zero in most situations
        ''' except when the AccessibleObject is returned as a child of its parent.
        ''' </summary>
        Private m_childID As Integer

        <DllImport("oleacc.dll")>
        Private Shared Function GetRoleText(ByVal dwRole As UInteger, <Out()> ByVal lpszRole As System.Text.StringBuilder, ByVal cchRoleMax As UInteger) As UInteger
        End Function

        ''' <summary>
        ''' PreserveSig False turns a failing HRESULT into a thrown COMException instead of a return
        ''' code.
        ''' </summary>
        <DllImport("oleacc.dll", ExactSpelling:=True, PreserveSig:=False)>
        Private Shared Function AccessibleObjectFromWindow(ByVal hwnd As IntPtr, ByVal dwObjectID As UInteger, <[In](), MarshalAs(UnmanagedType.LPStruct)> ByVal riid As Guid) As <MarshalAs(UnmanagedType.Interface)> Object
        End Function

        <DllImport("oleacc.dll")>
        Private Shared Function GetStateText(ByVal dwStateBit As UInteger, <Out()> ByVal lpszStateBit As System.Text.StringBuilder, ByVal cchStateBitMax As UInteger) As UInteger
        End Function

        <DllImport("oleacc.dll")>
        Private Shared Function WindowFromAccessibleObject(ByVal pacc As IAccessible, ByVal phwnd As IntPtr) As UInteger
        End Function

        ''' <summary>
        ''' Returns an HRESULT, and Children accepts 0 and 1 as success.
        ''' </summary>
        <DllImport("oleacc.dll")>
        Private Shared Function AccessibleChildren(ByVal paccContainer As IAccessible, ByVal iChildStart As Integer, ByVal cChildren As Integer, <Out()> ByVal rgvarChildren() As Object, ByRef pcObtained As Integer) As UInteger
        End Function
#End Region

#Region "Properties"
        ''' <summary>
        ''' Returns the inderlying IAccessible. Note that when this IAccessible was
        ''' returned as the child of another, then the IAccessible is the parent
        ''' and ChildID is the index of this child.
        ''' </summary>
        Public ReadOnly Property IAccessible() As IAccessible
            Get
                Return Me.iacc
            End Get
        End Property

        ''' <summary>
        ''' Returns the child ID of this object within the parent.
        ''' Usually this is zero, except for elements returned as children
        ''' from a parent.
        ''' </summary>
        Public ReadOnly Property ChildID() As Integer
            Get
                Return Me.m_childID
            End Get
        End Property

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Create given a standard interface and child id
        ''' </summary>
        Public Sub New(ByVal iacc As IAccessible, ByVal childID As Integer)
            ' Every property calls into iacc, so it may never be Nothing.
            If (iacc Is Nothing) Then
                Throw New ArgumentNullException
            End If

            If (childID <> 0) Then
                Try
                    ' Retrieve the IAccessible for the child if there is an associated 
                    ' IAccessible for the child.
                    ' According to MSDN, if there is an associated IAccessible for the child
                    ' the child is a simple element, otherwise the child is not an element:
                    ' http://msdn.microsoft.com/library/en-us/winauto/winauto/obtaining_accessible_information.asp
                    ' "If the child ID identifies a child element that does not possess an IAccessible 
                    ' interface, the parent object must release the child ID as necessary and free the memory 
                    ' used to hold the child ID after calling IAccessible methods on behalf of the child." 
                    Dim child = iacc.accChild(childID)
                    ' A child that has its own IAccessible is always held as that object with ID
                    ' 0.
                    If child IsNot Nothing Then
                        iacc = CType(child, IAccessible)
                        childID = 0
                    End If
                Catch ex As ArgumentException
                    ' Alguns elementes interceptam IAccessible.accChild(n) para lançar 
                    ' uma ArgumentException no lugar da normal COMException
                End Try
            End If

            ' Store the arguments
            Me.iacc = iacc
            ' From here on, a nonzero m_childID means the child has no IAccessible of its own.
            m_childID = childID
        End Sub

        ''' <summary>
        ''' Creates a SystemAccessibleObject for the given window or control.
        ''' </summary>
        Public Shared Function FromWindow(ByVal window As IntPtr, ByVal objectID As AccessibleObjectID) As SystemAccessibleObject
            ' The GUID is IID_IAccessible, which is what lets the result be cast on the next line.
            Dim pointerAccessible As Object = AccessibleObjectFromWindow(window, CType(objectID, UInteger), New Guid("{618736E0-3C3D-11CF-810C-00AA00389B71}"))
            Dim accessible As IAccessible = CType(pointerAccessible, IAccessible)
            Return New SystemAccessibleObject(accessible, 0)
        End Function

        Public Shared ReadOnly Property MouseCursor() As SystemAccessibleObject
            Get
                ' Window zero with OBJID_CURSOR asks for the system cursor. Unlike Caret, failures
                ' propagate to the caller.
                Return SystemAccessibleObject.FromWindow(IntPtr.Zero, AccessibleObjectID.OBJID_CURSOR)
            End Get
        End Property

        Public Shared ReadOnly Property Caret() As SystemAccessibleObject
            Get
                Dim r As SystemAccessibleObject
                Try
                    ' A COMException gives Nothing, so callers must check for it.
                    r = FromWindow(IntPtr.Zero, AccessibleObjectID.OBJID_CARET)
                Catch ex As COMException
                    r = Nothing
                End Try
                Return r
            End Get
        End Property


        Public Shared Function RoleToString(ByVal roleNumber As Integer) As String
            Dim SB As New System.Text.StringBuilder(1024)
            ' GetRoleText returns the number of characters copied into the 1024-character buffer.
            ' A return of 0 means the role has no text, and an exception is raised.
            Dim length As UInteger = GetRoleText(CType(roleNumber, UInteger), SB, CType(1024, UInteger))
            If length = 0 Then
                Throw New Exception("Invalid role number")
            End If
            Return SB.ToString()
        End Function


        ''' <summary>
        ''' Zero returns "None" without calling GetStateText.
        ''' </summary>
        Public Shared Function StateToString(ByVal stateNumber As Integer) As String
            If stateNumber = 0 Then
                Return "None"
            End If

            ' Get the lowest set bit in stateNumber. The call to GetStateText will fail
            ' if more than one bit is set.
            Dim lowestBit As Integer = stateNumber And (-stateNumber)

            ' In two's complement, x And -x keeps only the lowest set bit. So 20 (binary 10100)
            ' gives 4, leaving 16.
            Dim remainder As Integer = stateNumber - lowestBit
            Dim bitString As String = StateBitToString(lowestBit)

            ' Recursing on the remainder puts higher bits first. So 20 reads as the text for 16,
            ' then ", ", then the text for 4.
            If remainder = 0 Then
                Return bitString
            Else
                Return StateToString(remainder) & ", " & bitString
            End If
        End Function

        ''' <summary>
        ''' Special cased version of StateToString that only handles single bit states
        ''' </summary>
        Public Shared Function StateBitToString(ByVal stateBit As Integer) As String
            Dim SB As New System.Text.StringBuilder(1024)
            ' Only single-bit values are accepted, and a zero return raises an exception.
            Dim length As UInteger = GetStateText(CType(stateBit, UInteger), SB, CType(1024, UInteger))
            If length = 0 Then
                Throw New Exception("Invalid role number")
            End If
            Return SB.ToString()
        End Function

        Public ReadOnly Property Description() As String
            Get
                Return Me.iacc.accDescription(Me.m_childID)
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return Me.iacc.accName(Me.m_childID)
            End Get
        End Property


        Public ReadOnly Property Role() As Object
            Get
                Return Me.iacc.accRole(Me.m_childID)
            End Get
        End Property

        Public ReadOnly Property RoleIndex() As Integer
            Get
                Dim r As Object = Me.Role
                If TypeOf r Is Integer Then
                    Return CType(r, Integer)
                End If
                Return -1
            End Get
        End Property

        Public ReadOnly Property RoleString() As String
            Get
                Dim r As Object = Me.Role
                If TypeOf r Is Integer Then
                    Return SystemAccessibleObject.RoleToString(CType(r, Integer))
                Else
                    If TypeOf r Is String Then
                        Return CType(r, String)
                    Else
                        Return r.ToString()
                    End If
                End If
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                Return iacc.accValue(Me.m_childID)
            End Get
        End Property

        Public ReadOnly Property State() As Integer
            Get
                Return CType(iacc.accState(Me.m_childID), Integer)
            End Get
        End Property

        Public ReadOnly Property StateString() As String
            Get
                Return SystemAccessibleObject.StateToString(Me.State)
            End Get
        End Property

        Public ReadOnly Property Visible() As Boolean
            Get
                ' &H8000 is the MSAA invisible state bit. Any other state bits leave Visible True.
                Return (Me.State And &H8000) = 0
            End Get
        End Property

        Public ReadOnly Property Parent() As SystemAccessibleObject
            Get
                ' A simple child's parent is the same IAccessible with ID 0.
                If Me.m_childID <> 0 Then
                    Return New SystemAccessibleObject(Me.iacc, 0)
                End If
                Dim pacc As IAccessible = CType(Me.iacc.accParent, IAccessible)
                ' accParent is Nothing at the top of the tree.
                If pacc Is Nothing Then
                    Return Nothing
                End If
                Return New SystemAccessibleObject(pacc, 0)
            End Get
        End Property

        Public ReadOnly Property KeyboardShortcut() As String
            Get
                ' ArgumentException and NotImplementedException give "", while a COMException
                ' gives Nothing, so the two outcomes stay distinct.
                Try
                    Return Me.iacc.accKeyboardShortcut(Me.m_childID)
                Catch ex As ArgumentException
                    Return ""
                Catch ex As NotImplementedException
                    Return ""
                Catch ex As COMException
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property DefaultAction() As String
            Get
                Try
                    ' Only COMException is caught, and it gives Nothing.
                    Return Me.iacc.accDefaultAction(Me.m_childID)
                Catch ex As COMException
                    Return Nothing
                End Try
            End Get
        End Property

        Public Sub DoDefaultAction()
            ' This uses ChildID, so a simple child acts through its parent's IAccessible.
            Me.iacc.accDoDefaultAction(Me.ChildID)
        End Sub

        Public ReadOnly Property SelectedObjects() As SystemAccessibleObject()
            Get
                ' Simple children are not queried; they return an empty array.
                If Me.m_childID <> 0 Then
                    Return New SystemAccessibleObject() {}
                End If
                Dim sels As Object
                Try
                    sels = Me.iacc.accSelection
                Catch ex As NotImplementedException
                    Return New SystemAccessibleObject() {}
                Catch ex As COMException
                    Return New SystemAccessibleObject() {}
                End Try
                If sels Is Nothing Then
                    Return New SystemAccessibleObject() {}
                End If

                ' accSelection can return an enumerator, a single child ID or IAccessible, or
                ' Nothing. Each form is handled below.
                If TypeOf sels Is IEnumVARIANT Then
                    Dim enms As IEnumVARIANT = CType(sels, IEnumVARIANT)
                    enms.Reset()
                    Dim nums As New List(Of SystemAccessibleObject)()
                    Dim obj(0) As Object
                    ' Next returns 0 while it yields an item, and any other result ends the loop.
                    ' A negative Integer also stops it.
                    While enms.Next(1, obj, IntPtr.Zero) = 0
                        If TypeOf obj(0) Is Integer AndAlso CType(obj(0), Integer) < 0 Then
                            Exit While
                        End If
                        nums.Add(Me.ObjectToSAO(obj(0)))
                    End While
                    Return nums.ToArray()
                Else
                    If TypeOf sels Is Integer AndAlso CType(sels, Integer) < 0 Then
                        Return New SystemAccessibleObject() {}
                    Else
                        ' A single non-negative value is wrapped as one element.
                        Return New SystemAccessibleObject() {ObjectToSAO(sels)}
                    End If
                End If

            End Get
        End Property

        '''<summary>
        ''' Take a result from an accessor that should refer to an object (something
        ''' with a parent), and itnerpret is a either an IAccessible or a possible Int32.
        ''' In the first case SAO is returned by wrapping it around either the object or the
        ''' object's parent.
        ''' </summary>
        Private Function ObjectToSAO(ByVal obj As Object) As SystemAccessibleObject
            ' An Integer becomes a child of this object. Anything else is cast to IAccessible,
            ' which throws InvalidCastException if it is not one.
            If TypeOf obj Is Integer Then
                Return New SystemAccessibleObject(Me.iacc, CType(obj, Integer))
            Else
                Return New SystemAccessibleObject(CType(obj, IAccessible), 0)
            End If
        End Function

        Public ReadOnly Property Children() As SystemAccessibleObject()
            Get
                If Me.m_childID <> 0 Then
                    Return New SystemAccessibleObject() {}
                End If

                Dim accessibleChildCount As Integer = Me.iacc.accChildCount
                ' The array holds twice accChildCount, and slots left unfilled stay Nothing and
                ' are skipped. With zero children the array is empty and nothing is requested.
                Dim targetArray(accessibleChildCount * 2 - 1) As Object
                Dim returnCount As Integer
                Dim retVal As UInteger = AccessibleChildren(Me.iacc, 0, accessibleChildCount * 2, targetArray, returnCount)
                If (retVal <> 0) AndAlso (retVal <> 1) Then
                    Return New SystemAccessibleObject() {}
                End If
                ' A lone negative Integer counts as no children.
                If (returnCount = 1) AndAlso TypeOf targetArray(0) Is Integer AndAlso CType(targetArray(0), Integer) < 0 Then
                    Return New SystemAccessibleObject() {}
                End If
                Dim list As New List(Of SystemAccessibleObject)()
                For i As Integer = 0 To targetArray.Length - 1
                    If Not (targetArray(i) Is Nothing) Then
                        ' Entries that are neither Integer nor IAccessible are dropped.
                        Try
                            list.Add(Me.ObjectToSAO(targetArray(i)))
                        Catch ex As InvalidCastException
                        End Try
                    End If
                Next
                Return list.ToArray()
            End Get
        End Property


#End Region

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If
            Dim sao As SystemAccessibleObject = TryCast(obj, SystemAccessibleObject)
            If sao Is Nothing Then
                Return False
            End If
            ' Equality needs the same child ID and equal IAccessible objects. GetHashCode uses the
            ' same two fields, so equal objects hash alike.
            Return Me.m_childID = sao.m_childID AndAlso Me.iacc.Equals(sao.iacc)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.m_childID Xor Me.iacc.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Try
                ' Any failure reading the name or role gives "??".
                Return Me.Name & " [" & Me.RoleString & "]"
            Catch
                Return "??"
            End Try
        End Function

    End Class
End Namespace

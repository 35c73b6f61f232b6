' Reads the layout of open Access forms through the interop Application held by
' My.Component.ApplicationManager, and supplies a string list that compares by value. MyForm's
' methods find forms either by indexing Forms with a name or by scanning Forms and comparing names
' in lower case. When a direct match fails, they search the subform controls of a named parent
' form. Results are name/type pairs, record sources or booleans, and an empty list or "" when
' nothing matches. MyListOfString compares contents either by position or ignoring order, and
' copyAndSort sorts a copy rather than the list itself.
Namespace Tools

    ''' <summary>
    ''' Holds no state of its own; every call reads the live Forms collection, so results reflect
    ''' whichever forms are open at that moment.
    ''' </summary>
    Public Class MyForm
        ''' <summary>
        ''' Forms(nameForm) indexes Access's collection of open forms by name, so the form must
        ''' already be open. The result has one {control name, type name} array per control, in
        ''' collection order.
        ''' </summary>
        Public Function GetControlNameType(nameForm As String) As List(Of String())
            Dim ctrl As Microsoft.Office.Interop.Access.Control
            Dim lstRes As New List(Of String())
            TraceHelp.DebutTrace("MyForm", "GetControlNameType")
            For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms(nameForm).Controls.Count - 1
                ctrl = My.Component.ApplicationManager.Application.Forms(nameForm).Controls(i)
                ' Information.TypeName gives the runtime type name of the COM control, which
                ' becomes the second element of each pair.
                lstRes.Add(New String() {ctrl.Name, Microsoft.VisualBasic.Information.TypeName(ctrl)})
            Next

            TraceHelp.FinTrace("MyForm", "GetControlNameType")
            Return lstRes

        End Function

        ''' <summary>
        ''' Looks first for NameSourceSubForm as an open top-level form, which is how a subform
        ''' opened on its own appears. Only if none matches does it look inside NameForm for a
        ''' subform control named NameSubForm.
        ''' </summary>
        Public Function GetControlNameType(NameForm As String, NameSubForm As String, NameSourceSubForm As String) As List(Of String())
            Dim ctrl As Microsoft.Office.Interop.Access.Control
            Dim formSubForm As Microsoft.Office.Interop.Access.Form = Nothing
            Dim lstRes As New List(Of String())
            Dim subFormFound As Boolean = False


            TraceHelp.DebutTrace("MyForm", "GetControlNameType")
            ' The loop does not stop at the first match, so controls of every open form whose
            ' lowered name equals the lowered NameSourceSubForm are appended.
            For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
                'correspond au formulaire ou au sous-formulaire selon le niveau
                If (My.Component.ApplicationManager.Application.Forms(i).Name.ToLower = NameSourceSubForm.ToLower) Then
                    subFormFound = True
                    For i_ctrl As Integer = 0 To My.Component.ApplicationManager.Application.Forms(i).Controls.Count - 1
                        ctrl = My.Component.ApplicationManager.Application.Forms(i).Controls(i_ctrl)
                        lstRes.Add(New String() {ctrl.Name, Microsoft.VisualBasic.Information.TypeName(ctrl)})
                    Next
                End If
            Next
            'si aucun sous-formulaire ne correspond au niveau on va les rechercher un à un
            If (Not subFormFound) Then
                For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms(NameForm).Count - 1
                    ' Only SubForm controls are considered. The match is on the control's own name
                    ' (NameSubForm), not on the form it displays.
                    If (TypeOf My.Component.ApplicationManager.Application.Forms(NameForm).Controls(i) Is Microsoft.Office.Interop.Access.SubForm) Then
                        If (CType(My.Component.ApplicationManager.Application.Forms(NameForm).Controls(i), Microsoft.Office.Interop.Access.SubForm).Name.ToLower = NameSubForm.ToLower) Then
                            ' Reading SubForm.Form can raise an exception. Setting formSubForm to
                            ' Nothing then makes the control contribute no pairs instead of
                            ' aborting the search.
                            Try
                                'si ça ne marche pas on essaye de recherche le sous formulaire ailleurs
                                formSubForm = CType(My.Component.ApplicationManager.Application.Forms(NameForm).Controls(i), Microsoft.Office.Interop.Access.SubForm).Form
                            Catch ex As Exception
                                formSubForm = Nothing
                            End Try
                            If (formSubForm IsNot Nothing) Then
                                For i_ctrl As Integer = 0 To formSubForm.Controls.Count - 1
                                    ctrl = formSubForm.Controls(i_ctrl)
                                    lstRes.Add(New String() {ctrl.Name, Microsoft.VisualBasic.Information.TypeName(ctrl)})
                                Next
                            End If
                        End If
                    End If
                Next
            End If

            TraceHelp.FinTrace("MyForm", "GetControlNameType")
            Return lstRes

        End Function

        ''' <summary>
        ''' Returns the RecordSource of the first open form whose name matches ignoring case. For
        ''' example, "clients" finds a form named "Clients". Returns "" when no open form matches.
        ''' </summary>
        Public Function GetControlSource(NameForm As String) As String
            TraceHelp.DebutTrace("MyForm", "GetControlSource")
            For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
                If My.Component.ApplicationManager.Application.Forms(i).Name.ToLower = NameForm.ToLower Then
                    TraceHelp.FinTrace("MyForm", "GetControlSource")
                    Return My.Component.ApplicationManager.Application.Forms(i).RecordSource
                End If
            Next
            TraceHelp.FinTrace("MyForm", "GetControlSource")
            Return ""
        End Function

        ''' <summary>
        ''' Tries NameParentSubForm among open forms first, taking the first match. Otherwise it
        ''' scans NameForm's controls for a SubForm named NameSubForm and reads the RecordSource of
        ''' the form it shows. Result stays "" when neither search succeeds.
        ''' </summary>
        Public Function GetControlSource(NameForm As String, NameSubForm As String, NameParentSubForm As String) As String
            Dim parentFind As Boolean = False
            Dim SubFormFind As Boolean = False
            Dim Result As String = ""

            TraceHelp.DebutTrace("MyForm", "GetControlSource")
            'correspond au sous-formulaire racine
            For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
                If My.Component.ApplicationManager.Application.Forms(i).Name.ToLower = NameParentSubForm.ToLower Then
                    Result = My.Component.ApplicationManager.Application.Forms(i).RecordSource
                    parentFind = True
                    Exit For
                End If
            Next
            'si rien n'a été trouvé on va parcourir tous les sous-formulaires
            If Not parentFind Then
                For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms(NameForm).Controls.Count - 1
                    If (TypeOf My.Component.ApplicationManager.Application.Forms(NameForm).Controls(i) Is Microsoft.Office.Interop.Access.SubForm) Then
                        If (CType(My.Component.ApplicationManager.Application.Forms(NameForm).Controls(i), Microsoft.Office.Interop.Access.SubForm).Name.ToLower = NameSubForm.ToLower) Then
                            SubFormFind = True
                            ' The first SubForm control with a matching name wins, and Exit For
                            ' stops the scan there.
                            Result = CType(My.Component.ApplicationManager.Application.Forms(NameForm).Controls(i), Microsoft.Office.Interop.Access.SubForm).Form.RecordSource
                            Exit For
                        End If
                    End If
                Next
            End If

            TraceHelp.FinTrace("MyForm", "GetControlSource")
            Return Result
        End Function

        ''' <summary>
        ''' Takes the Form object directly, so it works equally on a top-level form or on the Form
        ''' behind a subform control. Names are compared in lower case.
        ''' </summary>
        Public Function FindControlName(Form As Microsoft.Office.Interop.Access.Form, NameControl As String) As Boolean
            TraceHelp.DebutTrace("MyForm", "FindControlName")
            For i As Integer = 0 To Form.Controls.Count - 1
                If CType(Form.Controls(i), Microsoft.Office.Interop.Access.Control).Name.ToLower = NameControl.ToLower Then
                    TraceHelp.FinTrace("MyForm", "FindControlName")
                    Return True
                End If
            Next
            TraceHelp.FinTrace("MyForm", "FindControlName")
            Return False
        End Function

        ''' <summary>
        ''' True only when one control matches both the name (ignoring case) and the control type.
        ''' Any exception raised while walking the controls turns into False.
        ''' </summary>
        Public Function FindControlNameType(Form As Microsoft.Office.Interop.Access.Form, NameControl As String, Typecontrol As Microsoft.Office.Interop.Access.AcControlType) As Boolean
            TraceHelp.DebutTrace("MyForm", "FindControlNameType")
            Try

                For i As Integer = 0 To Form.Controls.Count - 1
                    ' AndAlso means getControlType, and its late-bound call, only runs for
                    ' controls whose name already matches.
                    If CType(Form.Controls(i), Microsoft.Office.Interop.Access.Control).Name.ToLower = NameControl.ToLower AndAlso getControlType(CType(Form.Controls(i), Microsoft.Office.Interop.Access.Control)) = Typecontrol Then
                        TraceHelp.FinTrace("MyForm", "FindControlNameType")
                        Return True
                    End If
                Next
            Catch ex As Exception
                TraceHelp.FinTrace("MyForm", "FindControlNameType")
                Return False
            End Try
            TraceHelp.FinTrace("MyForm", "FindControlNameType")
            Return False
        End Function

        ''' <summary>
        ''' Reads ControlType through reflection InvokeMember on the COM object, then converts it
        ''' via ToString and CInt. A failed read yields 0, which the caller compares with
        ''' Typecontrol like any other value.
        ''' </summary>
        Public Function getControlType(Control As Microsoft.Office.Interop.Access.Control) As Integer
            Dim result As Integer
            TraceHelp.DebutTrace("MyForm", "getControlType")
            Try
                result = CInt(Control.GetType().InvokeMember("ControlType", Reflection.BindingFlags.GetProperty, Nothing, Control, New Object() {}).ToString())
            Catch ex As Exception
                TraceHelp.FinTrace("MyForm", "getControlType")
                result = 0
            End Try
            TraceHelp.FinTrace("MyForm", "getControlType")
            Return result
        End Function


    End Class

    Public Class MyListOfString
        Inherits List(Of String)

        ''' <summary>
        ''' Accepts any List(Of String), not only MyListOfString. It is True when both lists have
        ''' the same count and equal strings at every position. Null or non-list arguments return
        ''' False before any tracing starts.
        ''' </summary>
        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing OrElse Not TypeOf obj Is List(Of String) Then
                Return False
            Else
                Dim obj2 As List(Of String) = TryCast(obj, List(Of String))
                TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Equals")
                ' The count check keeps the index loop below within both lists' bounds. With equal
                ' counts, {"a","b"} against {"b","a"} fails at i = 0.
                If Me.Count <> obj2.Count Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")
                    Return False
                End If
                For i As Integer = 0 To obj2.Count - 1
                    If Me(i) <> obj2(i) Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")
                        Return False
                    End If
                Next
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")
                Return True
            End If
        End Function
        ''' <summary>
        ''' With Sort True this is the ordered comparison; with Sort False it counts items of this
        ''' list that occur in obj. Each item of obj is matched at most once, so {"a","a"}
        ''' against {"a","b"} counts 1 and returns False.
        ''' </summary>
        Public Overloads Function Equals(obj As Object, Sort As Boolean) As Boolean
            ' cpt counts items of this list that found an unused match in obj.
            Dim cpt As Integer = 0
            If obj Is Nothing OrElse Not TypeOf obj Is List(Of String) Then
                Return False
            Else
                Dim obj2 As List(Of String) = TryCast(obj, List(Of String))
                TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Equals")
                If Me.Count <> obj2.Count Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")
                    Return False
                End If
                If Sort Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")
                    ' This calls the one-argument overload, so Sort True gives the positional
                    ' comparison.
                    Return Equals(obj)
                End If
                ' Removals happen on a copy, so the caller's list is left unchanged while matched
                ' items are consumed.
                Dim rest As New List(Of String)(obj2)
                For i As Integer = 0 To Me.Count - 1
                    For j As Integer = 0 To rest.Count - 1
                        If Me(i) = rest(j) Then
                            cpt += 1
                            ' Exit For right after RemoveAt stops the inner loop before it indexes
                            ' past the shortened list. It also ensures one item of rest is
                            ' consumed per match.
                            rest.RemoveAt(j)
                            Exit For
                        End If
                    Next
                Next

                ' The counts are already known to be equal, so cpt equal to that count means every
                ' item found a partner. For example, {"a","b","a"} against {"a","a","b"} gives cpt
                ' = 3, so the result is True.
                If cpt <> obj2.Count Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")
                    Return False
                End If
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")
                Return True
            End If
        End Function

        ''' <summary>
        ''' GetRange(0, Count) copies all items into a new list, so sorting with the default string
        ''' comparer leaves this list's order intact. An empty list yields an empty copy.
        ''' </summary>
        Public Function copyAndSort() As List(Of String)
            Dim cp As List(Of String) = Me.GetRange(0, Me.Count)
            cp.Sort()
            Return cp
        End Function
    End Class
End Namespace

' Registers AutoCAD commands and AutoLISP functions that pass values to and from LISP as
' ResultBuffer and TypedValue items and report results on the command line. Several LISP functions
' share the active document's LISP symbol foo: SetFoo and SetFoo2 write it, and FetchFoo and
' FetchFoo2 read it back, so what the fetch functions report depends on what was last stored
' there. FetchFoo2 uses a native export together with the nested PinnedObject helper to turn an
' ObjectId into an ads name and test whether it names a selection set. Other functions parse
' string arguments, prompt for a point or keyword, or show a dialog form and return its values.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class MyCommands
    ''' <summary>
    ''' Pins a managed object with a GCHandle so its address stays fixed while native code reads it,
    ''' and frees the pin in Dispose, so it belongs in a Using block. A value type passed in is
    ''' boxed into Object, so the address points at that boxed copy, not at the caller's variable.
    ''' </summary>
    Class PinnedObject
        Implements IDisposable
        ''' <summary>
        ''' Allocated once in the constructor and released in Dispose; the address is only valid
        ''' between those two points.
        ''' </summary>
        Private handle As System.Runtime.InteropServices.GCHandle

        ' Sets the object to the pinned state
        Public Sub New(ByVal objectToPin As Object)
            ' Rejecting Nothing up front gives callers an ArgumentNullException that names the
            ' parameter.
            If objectToPin Is Nothing Then
                Throw New ArgumentNullException("objectToPin")
            End If
            ' A Pinned handle keeps the garbage collector from moving the object; GCHandle.Alloc
            ' throws for objects whose layout cannot be pinned.
            handle = System.Runtime.InteropServices.GCHandle.Alloc(objectToPin, GCHandleType.Pinned)
        End Sub

        ' Retrieves the pinned object address
        Public ReadOnly Property Address() As IntPtr
            Get
                ' Reading this after Dispose has freed the handle throws
                ' InvalidOperationException.
                Return handle.AddrOfPinnedObject
            End Get
        End Property

        ''' <summary>
        ''' This widening conversion lets a PinnedObject be passed straight where an IntPtr is
        ''' expected, as in the AdsNameToSelectionSet call in FetchFoo2.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal src As PinnedObject) As IntPtr
            Return src.handle.AddrOfPinnedObject
        End Operator

        ' Releases the handle
        Private Sub Dispose() Implements IDisposable.Dispose
            ' Dispose is private, so it is reached only through IDisposable, for example at the
            ' end of a Using block; the IsAllocated check makes a second call do nothing.
            If Me.handle.IsAllocated Then
                Me.handle.Free()
            End If
        End Sub

    End Class
    ' Declare the managed wrapper function
    <DllImport("acdb24.dll", EntryPoint:="?acdbGetAdsName@@YA?AW4ErrorStatus@Acad@@AEAY01_JVAcDbObjectId@@@Z", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function acdbGetAdsName(<Out()> ByRef adsName As AdsName, ByVal adsObjectId As ObjectId) As Integer
    End Function

    ''' <summary>
    ''' Native exports are bound by their exact decorated symbol names and Cdecl, so these
    ''' declarations resolve only against a DLL that exports exactly those symbols.
    ''' </summary>
    <DllImport("accore.dll", EntryPoint:="?acedRetName@@YAHQEB_JH@Z", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function acedRetName(ByVal adsName As AdsName, ByVal adsType As Integer) As Integer
    End Function

    ''' <summary>
    ''' Registered as a modal command in group MyGroup, with MyCommandLocal as its localized name;
    ''' running it has no effect.
    ''' </summary>
    <CommandMethod("MyGroup", "MyCommand", "MyCommandLocal", CommandFlags.Modal)>
    Public Sub MyCommand()

    End Sub

    ''' <summary>
    ''' UsePickSet lets the command see objects selected before it started, so GetSelection returns
    ''' them without prompting when such a selection exists.
    ''' </summary>
    <CommandMethod("MyGroup", "MyPickFirst", "MyPickFirstLocal", CommandFlags.Modal + CommandFlags.UsePickSet)>
    Public Sub MyPickFirst()
        ' Get the current document editor
        Dim objDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim objEditor As Editor = objDoc.Editor

        ' Get the selection set (uses the PickFirst selection if present)
        Dim objPSSResult As PromptSelectionResult = objEditor.GetSelection()

        ' Check the status of the selection
        If objPSSResult.Status = PromptStatus.Error Then

        End If
    End Sub

    ''' <summary>
    ''' The Session flag runs the command in application context rather than in a single document's
    ''' context.
    ''' </summary>
    <CommandMethod("MyGroup", "MySessionCmd", "MySessionCmdLocal", CommandFlags.Session)>
    Public Sub MySessionCmd()

    End Sub

    ''' <summary>
    ''' Returns 1 to LISP, whatever arguments are passed.
    ''' </summary>
    <LispFunction("MyLispFunction", "MyLispFunctionLocal")>
    Public Function MyLispFunction(args As ResultBuffer) As Object
        Return 1
    End Function

    ''' <summary>
    ''' Prints a fixed greeting; BonjourAU is the localized name of the same command.
    ''' </summary>
    <CommandMethod("MyGroup", "HelloAU", "BonjourAU", CommandFlags.Modal)>
    Public Sub HelloAU()
        ' Get the document and editor
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor

        ' Write a message to the AutoCAD Command Line
        ed.WriteMessage("Welcome to AU 2021!")
    End Sub

    <LispFunction("PrintArgs")>
    Public Function PrintArgs(rb As ResultBuffer) As Object
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        ' When LISP calls the function without arguments, rb is Nothing, so this branch separates
        ' that case from calls that pass arguments.
        If (rb = Nothing) = False Then
            Dim args As ResultBufferEnumerator = rb.GetEnumerator()
            ' Each argument arrives as one or more TypedValue items, with lists split into
            ' delimiters and elements, so every item prints its own Type and Value lines.
            While args.MoveNext
                Dim tv As TypedValue = args.Current
                ed.WriteMessage(vbLf + "Type: " + tv.TypeCode.ToString)
                ' Some TypedValue items carry no Value, so this check prints nil for them instead
                ' of calling ToString on Nothing.
                If IsNothing(tv.Value) = False Then
                    ed.WriteMessage(vbLf + "Value: " + tv.Value.ToString + vbLf)
                Else
                    ed.WriteMessage(vbLf + "Value: nil" + vbLf)
                End If
            End While
        Else
            ed.WriteMessage(vbLf + "No arguments provided" + vbLf)
        End If
        ' A Nil TypedValue makes the LISP call evaluate to nil.
        Return New TypedValue(LispDataType.Nil)
    End Function

    ''' <summary>
    ''' Takes up to two string arguments, name then ID, and prints them; every path returns nil to
    ''' LISP.
    ''' </summary>
    <LispFunction("Employee")>
    Public Function Employee(rb As ResultBuffer) As Object
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        If (rb = Nothing) = False Then
            ' The length counts every TypedValue, so a list argument also counts its delimiters;
            ' for example a single two-string list gives ListBegin, Text, Text, ListEnd, which is
            ' 4 items and is rejected.
            If rb.AsArray().Length <= 2 Then
                Dim name As String = ""
                Dim id As String = ""
                ' argPosition picks the field that each string fills: 0 is the name and 1 is the
                ' ID; the length check above leaves no third position.
                Dim argPosition As Integer = 0
                Dim args As ResultBufferEnumerator = rb.GetEnumerator()
                While args.MoveNext
                    Dim tv As TypedValue = args.Current
                    ' The first non-string item stops processing and returns nil before anything
                    ' is printed.
                    If tv.TypeCode = LispDataType.Text Then
                        Select Case argPosition
                            Case 0
                                name = tv.Value.ToString
                            Case 1
                                id = tv.Value.ToString
                        End Select
                    Else
                        ed.WriteMessage(vbLf + "; error: argument not of STR type" + vbLf)
                        Return New TypedValue(LispDataType.Nil)
                    End If
                    argPosition += 1
                End While
                ' With a single argument, such as (Employee "A"), the ID prints empty because id
                ' keeps its initial value.
                ed.WriteMessage(vbLf + "Name: " + name + vbLf + "ID: " + id + vbLf)
            Else
                ' These messages copy LISP's error style, but the function still returns nil
                ' instead of raising a LISP error.
                ed.WriteMessage(vbLf + "; error: too many arguments" + vbLf)
            End If
        Else
            ed.WriteMessage(vbLf + "; error: too few arguments" + vbLf)
        End If
        Return New TypedValue(LispDataType.Nil)
    End Function

    <LispFunction("StringReturn")>
    Public Function StringReturn(rb As ResultBuffer) As Object
        ' Returns the string "My Value" to LISP, whatever arguments are passed.
        Return New TypedValue(LispDataType.Text, "My Value")
    End Function

    ''' <summary>
    ''' With no arguments, stores "Default Value" in foo; with any arguments, stores nil, which
    ''' clears foo. Either way it returns the value it stored.
    ''' </summary>
    <LispFunction("SetFoo")>
    Public Function SetFoo(rb As ResultBuffer) As Object
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim tv As New TypedValue(LispDataType.Nil)
        If rb = Nothing Then
            tv = New TypedValue(LispDataType.Text, "Default Value")
            ed.WriteMessage(vbLf + "String assigned to FOO" + vbLf)
        End If
        ' The symbol is set in the active document's LISP environment, so each document has its
        ' own foo.
        doc.SetLispSymbol("foo", tv)
        Return tv
    End Function

    <LispFunction("FetchFoo")>
    Public Function FetchFoo(rb As ResultBuffer) As Object
        ' Nothing here is treated as foo being nil or unset.
        Dim obj = Core.Application.DocumentManager.MdiActiveDocument.GetLispSymbol("foo")
        Dim tv As New TypedValue(LispDataType.Nil)
        If IsNothing(obj) = False Then
            ' Returns the .NET type name of the stored value as a LISP string, not the value
            ' itself.
            tv = New TypedValue(LispDataType.Text, obj.GetType().Name())
        End If
        Return tv
    End Function

    <LispFunction("FetchFoo2")>
    Public Function FetchFoo2(rb As ResultBuffer) As Object
        Dim dwg As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim obj = dwg.GetLispSymbol("foo")
        If IsNothing(obj) = False Then
            ' A TypedValue from GetLispSymbol is reported as a list.
            If TypeOf obj Is TypedValue Then
                dwg.Editor.WriteMessage(vbLf + "List is assigned")
            Else
                ' Other values are sorted by their .NET TypeCode; the integral types listed
                ' without a message print nothing, and Decimal and Double both report Real.
                Select Case (Type.GetTypeCode(obj.GetType()))
                    Case TypeCode.Empty : Exit Select
                    Case TypeCode.DBNull : Exit Select
                    Case TypeCode.SByte : Exit Select
                    Case TypeCode.Byte : Exit Select
                    Case TypeCode.UInt16 : Exit Select
                    Case TypeCode.UInt32 : Exit Select
                    Case TypeCode.Int64 : Exit Select
                    Case TypeCode.UInt64 : Exit Select
                    Case TypeCode.Char : dwg.Editor.WriteMessage(vbLf + "Character assigned")
                        Exit Select
                    Case TypeCode.String : dwg.Editor.WriteMessage(vbLf + "String assigned")
                        Exit Select
                    Case TypeCode.Int16 : dwg.Editor.WriteMessage(vbLf + "Integer - Short assigned")
                        Exit Select
                    Case TypeCode.Int32 : dwg.Editor.WriteMessage(vbLf + "Integer - Long assigned")
                        Exit Select
                    Case TypeCode.Single : dwg.Editor.WriteMessage(vbLf + "Single assigned")
                        Exit Select
                    Case TypeCode.Decimal : dwg.Editor.WriteMessage(vbLf + "Real assigned")
                        Exit Select
                    Case TypeCode.Double : dwg.Editor.WriteMessage(vbLf + "Real assigned")
                        Exit Select
                    Case TypeCode.Boolean : dwg.Editor.WriteMessage(vbLf + "Boolean/T assigned")
                        Exit Select
                    ' Structures such as Point3d, Point2d and ObjectId all fall under
                    ' TypeCode.Object, so TypeOf tells them apart.
                    Case TypeCode.Object
                        If TypeOf obj Is Point3d Then
                            dwg.Editor.WriteMessage(vbLf + "Point3d assigned")
                            Exit Select
                        ElseIf TypeOf obj Is Point2d Then
                            dwg.Editor.WriteMessage(vbLf + "Point2d assigned")
                            Exit Select
                        ElseIf TypeOf obj Is ObjectId Then
                            'check if ename is really SSET
                            Dim entAdsName As New AdsName
                            ' obj is converted from Object to ObjectId at this call; this implicit
                            ' narrowing conversion compiles only with Option Strict off.
                            acdbGetAdsName(entAdsName, obj)
                            Dim sset As SelectionSet = Nothing

                            ' Pinning gives the ads name a fixed address, which the widening
                            ' operator passes as an IntPtr; the Using block releases the pin after
                            ' both the selection-set path and the single-entity path.
                            Using ptr As New PinnedObject(entAdsName)
                                Dim obji As DBObject = Nothing
                                Try
                                    ' A runtime exception from this conversion sends control to
                                    ' the branch that treats obj as a single entity name.
                                    sset = Marshaler.AdsNameToSelectionSet(ptr)
                                    dwg.Editor.WriteMessage(vbLf + "SSet assigned")
                                    ' Every selected object is opened read-only in one transaction
                                    ' to print its .NET class; an empty set prints only "SSet
                                    ' assigned".
                                    If sset.Count > 0 Then
                                        Using trn As Transaction = dwg.Database.TransactionManager.StartTransaction()
                                            For Each sset_obj As SelectedObject In sset
                                                If IsDBNull(sset_obj) = False Then
                                                    obji = trn.GetObject(sset_obj.ObjectId, OpenMode.ForRead)
                                                    dwg.Editor.WriteMessage(vbLf + obji.GetType().ToString() + vbLf)

                                                End If
                                            Next
                                        End Using
                                    End If
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    ' Single-entity path: obj is opened read-only on its own and
                                    ' its .NET class is printed.
                                    Using trn As Transaction = dwg.Database.TransactionManager.StartTransaction()
                                        dwg.Editor.WriteMessage(vbLf + "Ename assigned")
                                        obji = trn.GetObject(obj, OpenMode.ForRead)
                                        dwg.Editor.WriteMessage(vbLf + obji.GetType().ToString() + vbLf)
                                    End Using
                                Catch ex As System.Exception
                                End Try
                            End Using
                        Else
                            ' Any other structure gets a generic message.
                            dwg.Editor.WriteMessage(vbLf + "Object assigned")
                        End If

                End Select
            End If
        Else
            ' Nothing from GetLispSymbol is reported as nil.
            dwg.Editor.WriteMessage(vbLf + "nil assigned")
        End If

        ' Returns nil whatever was found, so the function reports only through the command line.
        Return New TypedValue(LispDataType.Nil)
    End Function

    ''' <summary>
    ''' With no arguments, stores the single string "My Value" in foo; otherwise stores all argument
    ''' items as an array and prints the type of each item.
    ''' </summary>
    <LispFunction("SetFoo2")>
    Public Function SetFoo2(rb As ResultBuffer) As Object
        Dim dwg As Document = Core.Application.DocumentManager.MdiActiveDocument
        ' values is left untyped so that it can hold either one TypedValue or a TypedValue array.
        Dim values
        If rb = Nothing Then
            values = New TypedValue(LispDataType.Text, "My Value")
            dwg.Editor.WriteMessage(vbLf + "String assigned")
        Else
            values = rb.AsArray()
            ' UBound is zero-based, so adding 1 gives the item count; for example a list of two
            ' integers gives 4: ListBegin, two integers and ListEnd.
            dwg.Editor.WriteMessage(vbLf + "Items in value: " + CStr(UBound(values) + 1))
            For Each rtv As TypedValue In values
                ' Type codes not listed here, such as nil or entity names, print nothing.
                Select Case rtv.TypeCode
                    Case LispDataType.ListBegin : dwg.Editor.WriteMessage(vbLf + "List - Begin assigned")
                        Exit Select
                    Case LispDataType.ListEnd : dwg.Editor.WriteMessage(vbLf + "List - End assigned")
                        Exit Select
                    Case LispDataType.Text : dwg.Editor.WriteMessage(vbLf + "String assigned")
                        Exit Select
                    Case LispDataType.Int16 : dwg.Editor.WriteMessage(vbLf + "Integer - Short assigned")
                        Exit Select
                    Case LispDataType.Int32 : dwg.Editor.WriteMessage(vbLf + "Integer - Long assigned")
                        Exit Select
                    Case LispDataType.Double : dwg.Editor.WriteMessage(vbLf + "Real assigned")
                        Exit Select
                    Case LispDataType.Point2d : dwg.Editor.WriteMessage(vbLf + "Point2D assigned")
                        Exit Select
                    Case LispDataType.Point3d : dwg.Editor.WriteMessage(vbLf + "Point3D assigned")
                        Exit Select
                    Case LispDataType.SelectionSet : dwg.Editor.WriteMessage(vbLf + "SSet assigned")
                        Exit Select
                End Select
            Next
        End If
        ' The same object is stored in foo and returned to LISP.
        dwg.SetLispSymbol("foo", values)
        Return values
    End Function

    ''' <summary>
    ''' Prompts for a point with the keywords Layer and Undo, and returns the point, the keyword or
    ''' nil.
    ''' </summary>
    <LispFunction("PointOrKWord")>
    Public Function PointOrKWord(rb As ResultBuffer) As Object
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim rtv As New TypedValue(LispDataType.Nil)
        ' The second argument is the keyword list, separated by spaces; the bracketed part of the
        ' message shows the same keywords to the user.
        Dim ppo As New PromptPointOptions(vbLf + "Specify a point or [Layer/Undo]: ", "Layer Undo")
        Dim ppr As PromptPointResult = ed.GetPoint(ppo)
        ' A picked point comes back as a Point3d, a keyword comes back as its text, and a cancel
        ' shows a message box; a cancel and any other status all return nil.
        If ppr.Status = PromptStatus.OK Then
            rtv = New TypedValue(LispDataType.Point3d, ppr.Value)
        ElseIf ppr.Status = PromptStatus.Keyword Then
            rtv = New TypedValue(LispDataType.Text, ppr.StringResult)
        ElseIf ppr.Status = PromptStatus.Cancel Then
            MsgBox("Input cancelled")
        End If

        Return rtv
    End Function

    ''' <summary>
    ''' Hands the LISP arguments to the frmInsNote form and returns its DialogValues if the dialog
    ''' closes with OK, or nil otherwise.
    ''' </summary>
    <LispFunction("DisplayInsNote")>
    Public Function DisplayInsNote(rb As ResultBuffer) As Object
        Dim tv As Object
        ' Using disposes the form once the dialog has closed, and its values are read before the
        ' End Using.
        Using fIN As New frmInsNote
            fIN.DialogValues = rb
            ' ShowDialog blocks until the form closes, so DialogResult and DialogValues are read
            ' only after the user has finished.
            fIN.ShowDialog()
            If fIN.DialogResult = DialogResult.OK Then
                tv = fIN.DialogValues
            Else
                tv = New TypedValue(LispDataType.Nil)
            End If
        End Using
        Return tv
    End Function

End Class

' Stand-in for AutoCAD's command line: loads the plug-in named on the command line, as NETLOAD does, and runs
' its commands and LISP functions as they are typed on standard input.
Public Module CommandLine
    Private ReadOnly Nil As New TypedValue(LispDataType.Nil)

    Public Sub Main(args As String())
        Dim table As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase), instances As New Dictionary(Of Type, Object)
        Core.Application.DocumentManager.MdiActiveDocument = New Document
        For Each type In GetType(CommandLine).Assembly.GetTypes().Concat(Assembly.LoadFrom(args(0)).GetTypes())
            For Each method In type.GetMethods()
                For Each a In method.GetCustomAttributes(False)
                    ' LISP functions are kept apart from commands by the "(" they are called with.
                    Dim prefix = If(TypeOf a Is LispFunctionAttribute, "(", "")
                    If prefix = "" AndAlso TypeOf a IsNot CommandMethodAttribute Then Continue For
                    table(prefix & a.GlobalName) = method
                    If a.LocalizedName IsNot Nothing Then table(prefix & a.LocalizedName) = method
                Next
            Next
        Next
        Do
            Console.Write(vbLf & "Command: ")
            Dim line = Console.ReadLine()
            If line Is Nothing Then Exit Do
            Try
                ' A string ends at the next double quote, so a backslash escape such as \" inside
                ' a string is not read the way AutoLISP reads it.
                Dim tokens = Regex.Matches(line, "(""[^""]*""|[()']|[^\s()'""]+)").Cast(Of Match).Select(Function(m) m.Value).ToList()
                If tokens.Count = 0 Then Continue Do
                Dim name = tokens(0), i = 2, items As New List(Of TypedValue), method As MethodInfo = Nothing, instance As Object = Nothing
                If name = "(" Then
                    name &= tokens(1)
                    While tokens(i) <> ")" : items.AddRange(ReadArgument(tokens, i, False)) : End While
                End If
                If Not table.TryGetValue(name, method) Then Throw New System.Exception("unknown command or function: " & name.TrimStart("("c))
                If Not method.IsStatic AndAlso Not instances.TryGetValue(method.DeclaringType, instance) Then
                    instance = Activator.CreateInstance(method.DeclaringType)
                    instances(method.DeclaringType) = instance
                End If
                ' As the host does, a LISP function called with no arguments gets Nothing.
                Dim result = method.Invoke(instance, If(name.StartsWith("("), {If(items.Count = 0, Nothing, New ResultBuffer(items.ToArray()))}, Nothing))
                If name.StartsWith("(") Then Console.WriteLine(Format(result))
            Catch ex As System.Exception
                Console.WriteLine(vbLf & "; error: " & If(ex.InnerException, ex).Message)
            End Try
        Loop
    End Sub

    ' Reads one argument as AutoLISP does; "(ssget)" and "(entlast)" are the host functions that may stand as one.
    Private Function ReadArgument(tokens As List(Of String), ByRef i As Integer, quoted As Boolean) As IEnumerable(Of TypedValue)
        Dim token = tokens(i), doc = Core.Application.DocumentManager.MdiActiveDocument, items As New List(Of TypedValue)
        i += 1
        If token = "'" Then Return ReadArgument(tokens, i, True)
        If token <> "(" Then Return {Atom(token)}
        If Not quoted Then
            token = tokens(i).ToLower()
            i += 2
            If token = "entlast" Then Return {If(doc.Database.Objects.Count = 0, Nil, New TypedValue(LispDataType.ObjectId, doc.Database.Objects.Keys.Last()))}
            If token <> "ssget" Then Throw New System.Exception("no function definition: " & token)
            Dim selection = doc.Editor.GetSelection()
            Return {If(selection.Status = PromptStatus.OK, New TypedValue(LispDataType.SelectionSet, selection.Value), Nil)}
        End If
        While tokens(i) <> ")" : items.AddRange(ReadArgument(tokens, i, True)) : End While
        i += 1
        ' A list of two or three reals is a point.
        If items.Count >= 2 AndAlso items.Count <= 3 AndAlso items.All(Function(v) v.TypeCode = LispDataType.Double) Then
            Dim c = items.Select(Function(v) CDbl(v.Value)).ToArray()
            Return {If(c.Length = 2, New TypedValue(LispDataType.Point2d, New Point2d(c(0), c(1))), New TypedValue(LispDataType.Point3d, New Point3d(c(0), c(1), c(2))))}
        End If
        items.Insert(0, New TypedValue(LispDataType.ListBegin))
        items.Add(New TypedValue(LispDataType.ListEnd))
        Return items
    End Function

    Private Function Atom(token As String) As TypedValue
        Dim int16 As Short, int32 As Integer, real As Double
        If token.StartsWith("""") Then Return New TypedValue(LispDataType.Text, token.Trim(""""c))
        If token.ToUpper() = "T" Then Return New TypedValue(LispDataType.T_atom)
        If Short.TryParse(token, int16) Then Return New TypedValue(LispDataType.Int16, int16)
        If Integer.TryParse(token, int32) Then Return New TypedValue(LispDataType.Int32, int32)
        If Double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, real) Then Return New TypedValue(LispDataType.Double, real)
        Return Nil ' nil, as any unbound symbol
    End Function

    ' Prints a value as the LISP command line does; a ResultBuffer or TypedValue array is the list of its items.
    Private Function Format(value As Object) As String
        If TypeOf value Is ResultBuffer Then value = value.AsArray()
        If TypeOf value Is TypedValue() Then
            Dim items = String.Join(" ", CType(value, TypedValue()).Select(Function(v) If(v.TypeCode = LispDataType.ListBegin, "(", If(v.TypeCode = LispDataType.ListEnd, ")", Format(v)))))
            Return If(items = "", "nil", "(" & items.Replace("( ", "(").Replace(" )", ")") & ")")
        End If
        If TypeOf value Is TypedValue Then
            If value.TypeCode = LispDataType.T_atom Then Return "T"
            value = value.Value
        End If
        If value Is Nothing Then Return "nil"
        If TypeOf value Is String Then Return """" & value & """"
        If TypeOf value Is Double Then Return CDbl(value).ToString("0.0#####", CultureInfo.InvariantCulture)
        If TypeOf value Is Point2d Then Return "(" & Format(value.X) & " " & Format(value.Y) & ")"
        If TypeOf value Is Point3d Then Return "(" & Format(value.X) & " " & Format(value.Y) & " " & Format(value.Z) & ")"
        If TypeOf value Is ObjectId Then Return "<Entity name: " & Hex(CType(value, ObjectId).Value) & ">"
        If TypeOf value Is SelectionSet Then Return "<Selection set: " & Hex(CType(value, SelectionSet).Id.Value) & ">"
        Return value.ToString()
    End Function

    ' The host's LINE command, so that the drawing holds something to select.
    <CommandMethod("ACAD", "LINE", Nothing, CommandFlags.Modal)>
    Public Sub DrawLine()
        Dim doc = Core.Application.DocumentManager.MdiActiveDocument
        Dim first = doc.Editor.GetPoint(New PromptPointOptions(vbLf & "Specify first point: ", ""))
        If first.Status <> PromptStatus.OK Then Return
        ' The command ends after one segment, whereas AutoCAD's LINE keeps asking for next points
        ' until the user presses Enter.
        Dim last = doc.Editor.GetPoint(New PromptPointOptions(vbLf & "Specify next point: ", ""))
        If last.Status = PromptStatus.OK Then doc.Database.Objects(ObjectId.NewId()) = New Line With {.StartPoint = first.Value, .EndPoint = last.Value}
    End Sub
End Module

' Stand-in for AutoCAD's .NET API: only the members that the plug-in and the stand-in command line call.

Namespace Autodesk.AutoCAD.Runtime
    Public Enum CommandFlags
        Modal = 0
        UsePickSet = 1
        Session = 2
    End Enum

    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly GlobalName, LocalizedName As String
        ''' <summary>
        ''' The group name and flags are dropped in this stub, so UsePickSet and Session change
        ''' nothing here, whereas AutoCAD applies them when it runs the command.
        ''' </summary>
        Public Sub New(groupName As String, globalName As String, localizedName As String, flags As CommandFlags)
            Me.GlobalName = globalName : Me.LocalizedName = localizedName
        End Sub
    End Class

    Public Class LispFunctionAttribute
        Inherits Attribute
        Public ReadOnly GlobalName, LocalizedName As String
        Public Sub New(globalName As String, Optional localizedName As String = Nothing)
            Me.GlobalName = globalName : Me.LocalizedName = localizedName
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class Marshaler
        ' The ads name holds the ObjectId's value (see acdb24.c); only a selection set's id gives a set.
        Public Shared Function AdsNameToSelectionSet(name As IntPtr) As SelectionSet
            Dim sset As SelectionSet = Nothing
            If SelectionSet.Sets.TryGetValue(New ObjectId(Marshal.ReadInt64(name)), sset) Then Return sset
            Throw New Exception("eNotASelectionSet")
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public Class Application
        Public Shared ReadOnly DocumentManager As New DocumentCollection
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class DocumentCollection
        Public MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Database As New Database, Editor As New Editor(Database)
        Private ReadOnly symbols As New Dictionary(Of String, TypedValue())(StringComparer.OrdinalIgnoreCase)

        ' A TypedValue, or an array of one, is stored as its value and Nil clears the symbol; more items are a list.
        Public Sub SetLispSymbol(name As String, value As Object)
            Dim items As TypedValue() = If(TypeOf value Is TypedValue, {CType(value, TypedValue)}, value)
            If items.Length = 1 AndAlso items(0).TypeCode = LispDataType.Nil Then symbols.Remove(name) Else symbols(name) = items
        End Sub

        Public Function GetLispSymbol(name As String) As Object
            Dim items As TypedValue() = Nothing
            If Not symbols.TryGetValue(name, items) Then Return Nothing
            If items.Length > 1 Then Return New TypedValue(LispDataType.ListBegin, items)
            If items(0).TypeCode = LispDataType.T_atom Then Return True
            If items(0).TypeCode = LispDataType.SelectionSet Then Return CType(items(0).Value, SelectionSet).Id
            Return items(0).Value
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum LispDataType As Short
        [Double] = 5001
        Point2d = 5002
        Int16 = 5003
        Text = 5005
        ObjectId = 5006
        SelectionSet = 5007
        Point3d = 5009
        Int32 = 5010
        ListBegin = 5016
        ListEnd = 5017
        Nil = 5019
        T_atom = 5021
    End Enum

    Public Structure TypedValue
        Public ReadOnly TypeCode As Short, Value As Object
        Public Sub New(typeCode As Short, Optional value As Object = Nothing)
            Me.TypeCode = typeCode : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly values As TypedValue()
        Public Sub New(ParamArray values As TypedValue())
            Me.values = values
        End Sub
        Public Function AsArray() As TypedValue()
            Return values.Clone()
        End Function
        Public Function GetEnumerator() As ResultBufferEnumerator
            Return New ResultBufferEnumerator With {.Values = values}
        End Function
        Public Shared Operator =(a As ResultBuffer, b As ResultBuffer) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As ResultBuffer, b As ResultBuffer) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class ResultBufferEnumerator
        Friend Values As TypedValue(), Index As Integer = -1
        Public Current As TypedValue
        Public Function MoveNext() As Boolean
            Index += 1
            If Index < Values.Length Then Current = Values(Index) : Return True
            Return False
        End Function
    End Class

    Public Structure ObjectId
        Private Shared last As Long
        Friend ReadOnly Value As Long
        Friend Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & Value & ")"
        End Function
        ' Entities and selection sets take their ids from this one counter, so they never collide.
        Friend Shared Function NewId() As ObjectId
            last += 1
            Return New ObjectId(last)
        End Function
    End Structure

    Public Structure AdsName
        Friend Name0, Name1 As Long
    End Structure

    Public Enum OpenMode
        ForRead
    End Enum

    Public Class DBObject
    End Class

    Public Class Line
        Inherits DBObject
        Public StartPoint, EndPoint As Point3d
    End Class

    Public Class Database
        Friend ReadOnly Objects As New Dictionary(Of ObjectId, DBObject)
        Public ReadOnly TransactionManager As New TransactionManager With {.Database = Me}
    End Class

    Public Class TransactionManager
        Friend Database As Database
        Public Function StartTransaction() As Transaction
            Return New Transaction With {.Database = Database}
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        Friend Database As Database
        ''' <summary>
        ''' The open mode is ignored and the stored object is returned as it is, whereas AutoCAD
        ''' opens the object in the mode asked for.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return Database.Objects(id)
        End Function
        ''' <summary>
        ''' Disposing does nothing in this stub, whereas disposing an AutoCAD transaction that was
        ''' not committed aborts it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        OK
        [Error]
        Cancel
        Keyword
    End Enum

    Public Class PromptSelectionResult
        Public Status As PromptStatus, Value As SelectionSet
    End Class

    Public Class PromptPointResult
        Public Status As PromptStatus, Value As Point3d, StringResult As String
    End Class

    Public Class PromptPointOptions
        Public ReadOnly Message, Keywords As String
        Public Sub New(message As String, keywords As String)
            Me.Message = message : Me.Keywords = keywords
        End Sub
    End Class

    Public Class SelectedObject
        Public ObjectId As ObjectId
    End Class

    Public Class SelectionSet
        Inherits List(Of SelectedObject)
        Friend Shared ReadOnly Sets As New Dictionary(Of ObjectId, SelectionSet)
        Friend ReadOnly Id As ObjectId = ObjectId.NewId()
        Friend Sub New(ids As IEnumerable(Of ObjectId))
            AddRange(ids.Select(Function(id) New SelectedObject With {.ObjectId = id}))
            Sets(Id) = Me
        End Sub
    End Class

    ' Writes to standard output and reads the user's answers from standard input.
    Public Class Editor
        Private ReadOnly database As Database
        Friend Sub New(database As Database)
            Me.database = database
        End Sub

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        ' "all" selects every entity; anything else selects nothing.
        Public Function GetSelection() As PromptSelectionResult
            Console.Write(vbLf & "Select objects: ")
            If Console.ReadLine()?.Trim().ToLower() <> "all" Then Return New PromptSelectionResult With {.Status = PromptStatus.Error}
            Return New PromptSelectionResult With {.Status = PromptStatus.OK, .Value = New SelectionSet(database.Objects.Keys)}
        End Function

        ' Reads "x,y" or "x,y,z", a keyword or its first letters, or an empty line to cancel; asks again otherwise.
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Do
                Console.Write(options.Message)
                Dim answer = Console.ReadLine()?.Trim()
                If String.IsNullOrEmpty(answer) Then Return New PromptPointResult With {.Status = PromptStatus.Cancel}
                Dim xyz = answer.Split(","c)
                If xyz.Length >= 2 AndAlso xyz.Length <= 3 AndAlso xyz.All(Function(n) Double.TryParse(n, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing)) Then
                    Dim c = Array.ConvertAll(xyz, Function(n) Double.Parse(n, CultureInfo.InvariantCulture))
                    Return New PromptPointResult With {.Status = PromptStatus.OK, .Value = New Point3d(c(0), c(1), If(c.Length = 3, c(2), 0))}
                End If
                Dim word = options.Keywords.Split(" "c).FirstOrDefault(Function(k) k.StartsWith(answer, StringComparison.OrdinalIgnoreCase))
                If word IsNot Nothing Then Return New PromptPointResult With {.Status = PromptStatus.Keyword, .StringResult = word}
            Loop
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point2d
        Public ReadOnly X, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Overrides Function ToString() As String
            Return $"({X},{Y})"
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Overrides Function ToString() As String
            Return $"({X},{Y},{Z})"
        End Function
    End Structure
End Namespace

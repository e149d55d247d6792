' Each test types lines at the stand-in command line with the plug-in loaded, as a user would, and reads what it prints.
Public Class CommandLineTests
    ' answerDialog presses a button of each dialog that the plug-in shows.
    Private Shared Function Run(input As String, Optional answerDialog As Action(Of Form) = Nothing) As String
        Dim output As New StringWriter, standardOutput = Console.Out
        ' Application.Idle also fires while a modal dialog's message loop waits, so this handler
        ' reaches each visible dialog. It copies OpenForms with ToList because answering a dialog
        ' can close it during the loop. Any input that opens a dialog needs answerDialog, because
        ' the handler calls it without a check.
        Dim onIdle As EventHandler = Sub()
                                         For Each f In Application.OpenForms.Cast(Of Form).Where(Function(d) d.Visible).ToList()
                                             answerDialog(f)
                                         Next
                                     End Sub
        ' Main reads the given lines from this reader. Once the reader runs out, ReadLine gives
        ' Nothing and Main returns, so every Run ends by itself.
        Console.SetIn(New StringReader(input))
        Console.SetOut(output)
        AddHandler Application.Idle, onIdle
        Try
            ' The plug-in assembly from the test output folder is the first argument, and Main
            ' loads its attributed methods together with its own.
            CommandLine.Main({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MyLISPFunctionsMyLISPFunctions.dll")})
        Finally
            ' The handler is removed and output restored even when Main throws, so later tests
            ' neither print into this writer nor have their dialogs answered by this handler.
            RemoveHandler Application.Idle, onIdle
            Console.SetOut(standardOutput)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub HelloAUWelcomesUnderItsGlobalAndLocalizedName()
        ' Splitting on the greeting gives one more piece than the number of times it appears, so
        ' subtracting one counts the greetings. The lowercase second name still matches because
        ' the command table ignores case.
        Assert.Equal(2, Run("HelloAU" & vbLf & "bonjourau").Split({"Welcome to AU 2021!"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub TemplateCommandsRunWithoutError()
        ' The selection prompt meets the end of input. ReadLine gives Nothing there, which is not
        ' "all", so nothing is selected. The loop then ends without another command.
        Dim output = Run("MyCommand" & vbLf & "MySessionCmd" & vbLf & "MyPickFirst" & vbLf)
        Assert.Contains("Select objects: ", output)
        Assert.DoesNotContain("error", output)
    End Sub

    <Fact>
    Public Sub MyLispFunctionReturnsOne()
        ' Input lines are not echoed into the captured output, so the printed result follows
        ' "Command: " directly.
        Assert.Contains("Command: 1" & vbLf, Run("(MyLispFunction ""x"" 2)"))
    End Sub

    <Fact>
    Public Sub PrintArgsPrintsEachArgumentsTypeAndValueOrThatThereAreNone()
        ' 7 parses as a Short, giving type 5003. The quoted list of three reals becomes a single
        ' Point3d item, giving type 5009. nil, as an unbound symbol, arrives as a Nil item, giving
        ' type 5019.
        Dim output = Run("(PrintArgs ""a"" 7 2.5 '(1.0 2.0 3.0) nil)" & vbLf & "(PrintArgs)")
        For Each line In {"Type: 5005" & vbLf & "Value: a", "Type: 5003" & vbLf & "Value: 7", "Type: 5001" & vbLf & "Value: 2.5", "Type: 5009", "Type: 5019" & vbLf & "Value: nil" & vbLf & "nil", "No arguments provided" & vbLf & "nil"}
            Assert.Contains(line, output)
        Next
    End Sub

    <Fact>
    Public Sub EmployeePrintsNameAndIdOrTheArgumentError()
        ' In the last call 1 arrives as an Int16, not Text, which should produce the STR-type
        ' error.
        Dim output = Run("(Employee ""Ann"" ""42"")" & vbLf & "(Employee)" & vbLf & "(Employee ""a"" ""b"" ""c"")" & vbLf & "(Employee ""a"" 1)")
        For Each line In {"Name: Ann" & vbLf & "ID: 42", "too few arguments", "too many arguments", "argument not of STR type"}
            Assert.Contains(line, output)
        Next
    End Sub

    <Fact>
    Public Sub StringReturnReturnsItsString()
        Assert.Contains("Command: ""My Value""", Run("(StringReturn)"))
    End Sub

    <Fact>
    Public Sub SetFooStoresTheDefaultStringAndAnArgumentClearsIt()
        Dim output = Run("(SetFoo)" & vbLf & "(FetchFoo)" & vbLf & "(SetFoo 1)" & vbLf & "(FetchFoo)")
        Assert.Contains("String assigned to FOO" & vbLf & """Default Value""", output)
        Assert.Contains("Command: ""String""" & vbLf & vbLf & "Command: nil" & vbLf & vbLf & "Command: nil", output)
    End Sub

    <Fact>
    Public Sub SetFoo2ReportsEachItemAndFetchFoo2TheStoredKind()
        ' The quoted list counts as one Point3d item, so four arguments give "Items in value: 4".
        Dim output = Run("(SetFoo2 ""a"" 5 2.5 '(1.0 2.0 3.0))" & vbLf & "(FetchFoo2)" & vbLf & "(SetFoo2 2.5)" & vbLf & "(FetchFoo2)")
        Assert.Contains("Items in value: 4" & vbLf & "String assigned" & vbLf & "Integer - Short assigned" & vbLf & "Real assigned" & vbLf & "Point3D assigned(""a"" 5 2.5 (1.0 2.0 3.0))", output)
        Assert.Contains("List is assigned", output)
        Assert.Contains("Real assignednil", output)
    End Sub

    <Fact>
    Public Sub FetchFoo2TellsASelectionSetFromOneEntityAndNil()
        ' LINE with 0,0 and 1,1 puts one Line in the drawing. The line "all" answers the prompt
        ' that (ssget) raises while its argument is read. (entlast) then gives the Line's id, and
        ' (SetFoo 1) leaves FOO nil for the last FetchFoo2.
        Dim output = Run("LINE" & vbLf & "0,0" & vbLf & "1,1" & vbLf & "(SetFoo2 (ssget))" & vbLf & "all" & vbLf & "(FetchFoo2)" & vbLf & "(SetFoo2 (entlast))" & vbLf & "(FetchFoo2)" & vbLf & "(SetFoo 1)" & vbLf & "(FetchFoo2)")
        Assert.Contains("SSet assigned" & vbLf & "Autodesk.AutoCAD.DatabaseServices.Line", output)
        Assert.Contains("Ename assigned" & vbLf & "Autodesk.AutoCAD.DatabaseServices.Line", output)
        Assert.Contains("nil assigned", output)
    End Sub

    <Fact>
    Public Sub PointOrKWordReturnsThePointTheKeywordOrNilOnCancel()
        ' The three answers cover GetPoint's cases. "1,2" is a point with Z of 0, "u" is a prefix
        ' of the keyword Undo, and the end of input cancels, which prints nil.
        Dim output = Run("(PointOrKWord)" & vbLf & "1,2" & vbLf & "(PointOrKWord)" & vbLf & "u" & vbLf & "(PointOrKWord)" & vbLf, Sub(f) f.Close())
        Assert.Contains("(1.0 2.0 0.0)", output)
        Assert.Contains("""Undo""", output)
        Assert.Contains("[Layer/Undo]: nil", output)
    End Sub

    <Fact>
    Public Sub DisplayInsNoteReturnsTheEditedLinesOnOKAndNilOnCancel()
        Dim dialog As Form = Nothing
        Dim edited = Run("(DisplayInsNote ""a"" ""b"")", Sub(f)
                                                           dialog = f
                                                           ' AppendText adds a third line after the two filled
                                                           ' in from the arguments, so OK should make the
                                                           ' dialog return a, b and c.
                                                           f.Controls.OfType(Of TextBox).First().AppendText(vbCrLf & "c")
                                                           f.AcceptButton.PerformClick()
                                                       End Sub)
        Assert.Contains("Command: (""a"" ""b"" ""c"")", edited)
        ' A form shown with ShowDialog is only hidden when it closes, so this checks that the
        ' plug-in disposes the dialog itself.
        Assert.True(dialog.IsDisposed)
        ' Cancel must give nil even though the dialog was filled with a value.
        Assert.Contains("Command: nil", Run("(DisplayInsNote ""a"")", Sub(f) f.CancelButton.PerformClick()))
    End Sub
End Class

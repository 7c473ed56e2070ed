Public Class CodeTests

    <Fact>
    Public Sub FormulaReturnsMainsResultWithOneOrTwoValues()
        Dim Code As New Code()
        ' 10 * 2 + 1 gives 21 and 10 / 2 gives 5, each returned with no decimal part.
        Assert.Equal("21", Code.RunFunction("public class TalviNoClass { public double main(double v, double s) { return v * 2 + s; } }", 10, 1))
        Assert.Equal("5", Code.RunFunction("public class TalviNoClass { public double main(double v) { return v / 2; } }", 10))
        ' Without BO and EXE no empty reference name goes to the compiler, whatever files the current folder holds.
        Assert.False(Code.ReferenceSection(New CodeDom.Compiler.CompilerParameters(), "", "").ReferencedAssemblies.Contains(""))
    End Sub

    <Fact>
    Public Sub FormulaThatDoesNotCompileOrHasNoClassIsRefused()
        Dim Code As New Code()
        ' The missing semicolon after "return v" makes the compile fail on the source's first
        ' line.
        Assert.StartsWith("Error Line 1, ", Code.RunFunction("public class TalviNoClass { public double main(double v) { return v } }", 1))
        Assert.Equal("Can't load class...", Code.RunFunction("public class Other { public double main(double v) { return v; } }", 1))
    End Sub

    <Fact>
    Public Sub FormScriptChangesTheLiveForm()
        Using MyForm As New Form()
            MyForm.Show()
            Dim Script As String = "using System.Windows.Forms; public class TalviNoClass { public void main(Form f) { f.Text = ""Changed""; f.Controls.Add(new Button { Name = ""Added"" }); } }"
            Assert.True(New Code().CompileCode(Script, MyForm, "", ""))
            Application.DoEvents()
            Assert.Equal("Changed", MyForm.Text)
            Assert.True(MyForm.Controls.ContainsKey("Added"))
        End Using
    End Sub

    <Fact>
    Public Sub FormScriptThatFailsReturnsFalseAndIsPutOnTheClipboard()
        Dim Script As String = "public class TalviNoClass { public void main(System.Windows.Forms.Form f) { f.Text = 1 } }"
        Using MyForm As New Form()
            ' With the last argument True, a script that fails to compile makes CompileCode return
            ' False and leaves the script text on the clipboard.
            Assert.False(New Code().CompileCode(Script, MyForm, "", "", True))
            Assert.Equal(Script, Clipboard.GetText())
            Assert.False(New Code().CompileCode("public class Other { }", MyForm, "", "", True))
        End Using
    End Sub

End Class

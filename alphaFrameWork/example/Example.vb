' Runs a formula with Code.RunFunction, then a form script with Code.CompileCode on a live form: the
' script adds a label, which the form then shows.
Module Example
    Sub Main()
        Dim Code As New Code()
        Console.WriteLine("Formula (21.5 C in F): " & Code.RunFunction("public class TalviNoClass { public double main(double value, double ms) { return value * 1.8 + 32; } }", 21.5, 0))
        Using MyForm As New Form()
            MyForm.Text = "alphaFrameWork example"
            MyForm.Show()
            Dim Script As String = "using System.Windows.Forms; public class TalviNoClass { public void main(Form f) { f.Controls.Add(new Label { Name = ""Added"", Text = ""Added by the script"", AutoSize = true }); } }"
            Console.WriteLine("Form script ran: " & Code.CompileCode(Script, MyForm, "", ""))
            Application.DoEvents()
            Console.WriteLine("The form shows: " & MyForm.Controls("Added").Text)
        End Using
    End Sub
End Module

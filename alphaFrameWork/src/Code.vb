' Compiles C# source text in memory at run time, creates an instance of a class named TalviNoClass
' from the result and calls its main method by reflection. CompileCode passes a Form to main,
' reports failures in message boxes and returns a Boolean. RunFunction passes one or two Double
' values and returns main's result as text, or an error message as the same string. Both build
' their compiler settings through ReferenceSection, which adds framework assemblies, the optional
' BO and EXE paths, and DLLs found relative to the current directory. Only the first compiler
' error is reported.
Imports System.Reflection
Imports System.CodeDom.Compiler
Imports System.Windows.Forms
Public Class Code
    Public Function CompileCode(MyCode As String, MyForm As Form, BO As String, EXE As String, Optional NoErrorMessage As Boolean = False, Optional CreateDll As Boolean = False) As Boolean
        ' Empty or whitespace-only source counts as success without compiling anything.
        If MyCode.Trim().Length = 0 Then Return True
        Dim aCodeDomProvider As CodeDom.Compiler.CodeDomProvider = CodeDom.Compiler.CodeDomProvider.CreateProvider("CSharp")
        Dim objCompilerParametrs As New System.CodeDom.Compiler.CompilerParameters
        ' ReferenceSection adds to the passed object and returns that same object, so the order
        ' relative to GenerateInMemory does not matter.
        objCompilerParametrs = ReferenceSection(objCompilerParametrs, BO, EXE)
        objCompilerParametrs.GenerateInMemory = True
        Dim objCompilerResults As CodeDom.Compiler.CompilerResults = aCodeDomProvider.CompileAssemblyFromSource(objCompilerParametrs, MyCode)

        If objCompilerResults.Errors.HasErrors Then
            ' On compile errors the failing source is placed on the clipboard so it can be pasted
            ' and inspected. MyCode is known to be non-empty here.
            Clipboard.Clear()
            Clipboard.SetText(MyCode)
            ' The line number refers to a line inside MyCode, not inside this file.
            If NoErrorMessage = False Then MessageBox.Show("Error Line " + objCompilerResults.Errors(0).Line.ToString() + ", " + objCompilerResults.Errors(0).ErrorText)
            Return False
        Else
            Dim objAssembly As Assembly = objCompilerResults.CompiledAssembly
            ' The script must declare a public class named TalviNoClass outside any namespace,
            ' with a parameterless constructor. Otherwise CreateInstance returns Nothing.
            Dim objFunctionInstance As Object = objAssembly.CreateInstance("TalviNoClass")
            If objFunctionInstance Is Nothing Then
                If NoErrorMessage = False Then MessageBox.Show("Can't load class...")
                Return False
            Else
                Try
                    ' With CreateDll set, the class is only compiled and instantiated, main is not
                    ' called, and the result is True.
                    If CreateDll = True Then
                    Else
                        ' main must be a public instance method taking one argument that accepts a
                        ' Form. Exceptions thrown inside it arrive wrapped by reflection, so the
                        ' message shown is the wrapper's message.
                        objFunctionInstance.GetType().InvokeMember("main", BindingFlags.InvokeMethod, Nothing, objFunctionInstance, New Object() {MyForm})
                    End If

                Catch ex As Exception
                    If NoErrorMessage = False Then MessageBox.Show(ex.Message)
                    Return False
                End Try

                Return True

            End If
        End If

    End Function
    Public Function ReferenceSection(ByVal objCompilerParametrs As System.CodeDom.Compiler.CompilerParameters, BO As String, EXE As String) As System.CodeDom.Compiler.CompilerParameters
        objCompilerParametrs.ReferencedAssemblies.Add("System.dll")
        objCompilerParametrs.ReferencedAssemblies.Add("System.Drawing.dll")
        objCompilerParametrs.ReferencedAssemblies.Add("System.Windows.Forms.dll")
        objCompilerParametrs.ReferencedAssemblies.Add("System.Windows.Forms.DataVisualization.dll")
        objCompilerParametrs.ReferencedAssemblies.Add("Microsoft.CSharp.dll")
        objCompilerParametrs.ReferencedAssemblies.Add("System.Data.dll")
        objCompilerParametrs.ReferencedAssemblies.Add("System.Xml.dll")


        Try
            ' Dir returns an empty string when no file matches, so the path is added only if it
            ' exists. The Try block ignores errors from Dir or from a BO of Nothing.
            If BO.Length > 0 AndAlso Dir(BO).Length > 0 Then
                objCompilerParametrs.ReferencedAssemblies.Add(BO)
            End If
        Catch ex As Exception
        End Try
        If EXE.Length > 0 AndAlso Dir(EXE).Length > 0 Then objCompilerParametrs.ReferencedAssemblies.Add(EXE)
        ' These bare names resolve against the current working directory, not the application
        ' folder.
        If Dir("alphaFrameWork.dll").Length > 0 Then objCompilerParametrs.ReferencedAssemblies.Add("alphaFrameWork.dll")
        If Dir("templates.dll").Length > 0 Then objCompilerParametrs.ReferencedAssemblies.Add("templates.dll")
        If Dir("Syncfusion.Shared.Base.dll").Length > 0 Then objCompilerParametrs.ReferencedAssemblies.Add("Syncfusion.Shared.Base.dll")
        Dim ReadFolder As String
        ReadFolder = "dlls\"
        Dim S As String
        ' Dir with a pattern returns the first matching file name without its folder, so the
        ' folder prefix is added back before the reference is added.
        S = Dir(ReadFolder & "*.dll")
        While S <> ""
            S = ReadFolder & S
            objCompilerParametrs.ReferencedAssemblies.Add(S)
            S = Dir()
        End While
        ' A new pattern restarts Dir's search, so the dlls loop must end before this one starts.
        ' Each later Dir() call continues only the most recent pattern.
        S = Dir("*ClassLibrary.dll")
        While S <> ""
            objCompilerParametrs.ReferencedAssemblies.Add(S)
            S = Dir()
        End While

        Return objCompilerParametrs
    End Function
    Public Function RunFunction(MyCode As String, MaVal As Double, Optional Sec As Double = -1, Optional BO As String = "", Optional EXE As String = "") As String
        Try
            ' The source is always copied to the clipboard, and any clipboard failure is ignored.
            Clipboard.SetText(MyCode)
        Catch ex As Exception
        End Try
        Dim RetValue As String = ""

        Dim aCodeDomProvider As CodeDom.Compiler.CodeDomProvider = CodeDom.Compiler.CodeDomProvider.CreateProvider("CSharp")
        Dim objCompilerParametrs As New System.CodeDom.Compiler.CompilerParameters
        objCompilerParametrs.GenerateInMemory = True
        objCompilerParametrs = ReferenceSection(objCompilerParametrs, BO, EXE)
        Dim objCompilerResults As CodeDom.Compiler.CompilerResults = aCodeDomProvider.CompileAssemblyFromSource(objCompilerParametrs, MyCode)
        If objCompilerResults.Errors.HasErrors Then
            Try
                Dim ErrorString As String = "Error Line "
                ErrorString += objCompilerResults.Errors(0).Line.ToString()
                ErrorString += ", "
                ErrorString += objCompilerResults.Errors(0).ErrorText
                aCodeDomProvider = Nothing
                objCompilerParametrs = Nothing
                objCompilerResults = Nothing
                Return ErrorString
            Catch ex As Exception
                aCodeDomProvider = Nothing
                objCompilerParametrs = Nothing
                objCompilerResults = Nothing
                Return ex.Message
            End Try
        Else
            Dim objAssembly As Assembly = objCompilerResults.CompiledAssembly
            Dim objFunctionInstance As Object = objAssembly.CreateInstance("TalviNoClass")
            If objFunctionInstance Is Nothing Then
                aCodeDomProvider = Nothing
                objCompilerParametrs = Nothing
                objCompilerResults = Nothing
                objAssembly = Nothing
                objFunctionInstance = Nothing
                Return "Can't load class..."
            Else
                Try
                    ' Sec is the sentinel for a one-argument call: leaving it at -1 calls
                    ' main(MaVal), while Sec = 2.5 calls main(MaVal, 2.5). Passing -1 explicitly
                    ' also gives the one-argument call.
                    If Sec = -1 Then
                        ' If main returns Nothing, ToString throws. The catch below then returns
                        ' that exception's message as the result.
                        RetValue = objFunctionInstance.GetType().InvokeMember("main", BindingFlags.InvokeMethod, Nothing, objFunctionInstance, New Object() {MaVal}).ToString()
                    Else
                        RetValue = objFunctionInstance.GetType().InvokeMember("main", BindingFlags.InvokeMethod, Nothing, objFunctionInstance, New Object() {MaVal, Sec}).ToString()
                    End If

                Catch ex As Exception
                    RetValue = ex.Message
                End Try
                aCodeDomProvider = Nothing
                objCompilerParametrs = Nothing
                objCompilerResults = Nothing
                objAssembly = Nothing
                objFunctionInstance = Nothing
                Return RetValue
            End If
        End If
    End Function

End Class

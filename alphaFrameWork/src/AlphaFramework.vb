Imports System.Globalization

''' <summary>
''' Settings and helpers that every business object asks for: the language of the messages, the
''' customization control, the search template conditions of the ReadZoom lists and the folders.
''' </summary>
Public Class AlphaFramework

    ''' <summary>The language code of the message tables ("gr" Greek, anything else English).</summary>
    Public ReadOnly Property lang As String
        Get
            Return If(ConfigurationManager.AppSettings("lang"), "gr")
        End Get
    End Property

    ''' <summary>
    ''' False when customization\control.ini, beside the program, lists the name on a line of its own.
    ''' </summary>
    Public Function customizationControl(Name As String) As Boolean
        Dim ControlFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "customization", "control.ini")
        If Not File.Exists(ControlFile) Then Return True
        For Each Line As String In File.ReadAllLines(ControlFile)
            If Line.Trim() = Name Then Return False
        Next
        Return True
    End Function

    Public Function MakeNo(Text As String, Optional Digits As Integer = 2) As Double
        Dim Value As Double
        If Double.TryParse(Text, NumberStyles.Any, CultureInfo.CurrentCulture, Value) Then Return Math.Round(Value, Digits)
        Return 0
    End Function

    Public Function MakeDate(Text As String) As DateTime
        Dim Value As DateTime
        If DateTime.TryParse(Text, Value) Then Return Value
        Return DateTime.MinValue
    End Function

    ''' <summary>The text after SELECT of a list, such as "TOP 100", from the setting ZoomTop.FormName.</summary>
    Public Function GetZoomTop(FormName As String) As String
        Return If(ConfigurationManager.AppSettings("ZoomTop." & FormName), "")
    End Function

    ''' <summary>
    ''' Any of the model's text fields that matches its text, qualified by the table:
    ''' "(Table.[Id] Like '%' Or Table.[Description] Like '%')". Null and blank fields are left out.
    ''' </summary>
    Public Function WhereFunc(Fields As Object, Table As String, Optional Exact As Boolean = False) As String
        Dim Conditions As New List(Of String)
        For Each Field As Reflection.PropertyInfo In Fields.GetType().GetProperties()
            If Field.PropertyType IsNot GetType(String) Then Continue For
            Dim Value As String = CStr(Field.GetValue(Fields, Nothing))
            If Value <> "" Then Conditions.Add(Table & ".[" & Field.Name & "]" & Condition(Value, Exact))
        Next
        Return "(" & String.Join(" Or ", Conditions) & ")"
    End Function

    Public Function WhereFuncF(Field As String, Value As String, Optional Exact As Boolean = False) As String
        Return " And " & Field & Condition(Value, Exact)
    End Function

    Private Function Condition(Value As String, Exact As Boolean) As String
        Return If(Exact, " = '", " Like '") & Value.Replace("'", "''") & "'"
    End Function

    ''' <summary>Makes Parent\Folder when it is missing.</summary>
    Public Sub chkeckfolders(Folder As String, Parent As String)
        Directory.CreateDirectory(Path.Combine(Parent.Replace("\"c, Path.DirectorySeparatorChar), Folder))
    End Sub

End Class

Imports System.IO

Public Class FrameworkTests

    ''' <summary>
    ''' WhereFunc reads only String properties, so Id and Description, holding "a'%", become
    ''' conditions; Relation (Nothing) and Comments ("") are left out, and the Double Count is
    ''' skipped.
    ''' </summary>
    Private Class Template
        Public Property Id As String = "a'%"
        Public Property Description As String = "a'%"
        Public Property Relation As String = Nothing
        Public Property Comments As String = ""
        Public Property Count As Double = 1
    End Class

    <Fact>
    Public Sub NamesListedInTheCustomizationControlAreRefused()
        Dim Folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "customization")
        Directory.CreateDirectory(Folder)
        ' Each line of control.ini is trimmed and compared with the name, so only
        ' "Controllers_Insert" is refused.
        File.WriteAllLines(Path.Combine(Folder, "control.ini"), {"Controllers_Insert"})
        Try
            Assert.False(New AlphaFramework().customizationControl("Controllers_Insert"))
            Assert.True(New AlphaFramework().customizationControl("Controllers_Update"))
        Finally
            ' Deleting the file in Finally leaves no control file, and with none every name is
            ' allowed, as the last assertion checks.
            File.Delete(Path.Combine(Folder, "control.ini"))
        End Try
        Assert.True(New AlphaFramework().customizationControl("Controllers_Insert"))
    End Sub

    <Fact>
    Public Sub WhereFuncSearchesTheTextFieldsOfATemplate()
        Dim Framework As New AlphaFramework()
        ' The quote in "a'%" is doubled to "a''%" while % stays a Like wildcard, and WhereFuncF
        ' adds its condition after " And ".
        Assert.Equal("(Controllers.[Id] Like 'a''%' Or Controllers.[Description] Like 'a''%') And [Block] Like 'b1'",
                     Framework.WhereFunc(New Template(), "Controllers") & Framework.WhereFuncF("[Block]", "b1"))
        Dim Data As New datalayer()
        Dim Id As String = Guid.NewGuid().ToString()
        Assert.True(Data.ExecuteNonQuery("Insert Into Controllers (Id, Description, Block) Values ('" & Id & "', 'a''b', 'b1')"))
        Assert.True(Data.ExecuteNonQuery("Insert Into Controllers (Id, Description, Comments, Block) Values ('" & Guid.NewGuid().ToString() & "', 'x', '', 'b1')"))
        ' Only the first row matches, because its Description a'b starts with a'; the second row's
        ' "x" and generated Id don't, and its empty Comments is not searched.
        Dim Found As DataTable = Data.ReadDataTable("SELECT Id FROM Controllers Where " & Framework.WhereFunc(New Template(), "Controllers") & Framework.WhereFuncF("[Block]", "b1"))
        Assert.Equal(1, Found.Rows.Count)
        Assert.Equal(Id, Found.Rows(0)("Id"))
        Assert.Equal(0, Data.ReadDataTable("SELECT Id FROM Controllers Where " & Framework.WhereFunc(New Template(), "Controllers") & Framework.WhereFuncF("[Block]", "b2")).Rows.Count)
    End Sub

    <Fact>
    Public Sub FailingStatementsGiveFalseAndNoRows()
        Dim Data As New datalayer()
        ' A missing table makes ExecuteNonQuery return False and ReadDataTable return an empty
        ' table, since both catch the failure.
        Assert.False(Data.ExecuteNonQuery("Insert Into NoSuchTable (Id) Values ('x')"))
        Assert.Equal(0, Data.ReadDataTable("SELECT * FROM NoSuchTable").Rows.Count)
        ' No matching row makes ReadDataCol return "", and the empty connection arguments select
        ' the "Automation" connection string.
        Assert.Equal("", Data.ReadDataCol("SELECT Id FROM Controllers Where Id = 'none'", "", ""))
    End Sub

    <Fact>
    Public Sub PictureGoesThroughImgAndComesBack()
        Dim Data As New datalayer()
        Dim Id As String = Guid.NewGuid().ToString()
        Dim Picture As Byte() = {137, 80, 78, 71, 0, 255}
        Assert.True(Data.ExecuteNonQuery("Insert Into Controllers (Id) Values ('" & Id & "')"))
        ' The bytes are bound as the parameter @img, not written into the SQL text, and come back
        ' unchanged as a Byte array.
        Assert.True(Data.ExecuteNonQuery("Update Controllers Set Picture = @img Where Id = '" & Id & "'", Picture))
        Assert.Equal(Picture, CType(Data.ReadDataTable("SELECT Picture FROM Controllers Where Id = '" & Id & "'").Rows(0)("Picture"), Byte()))
    End Sub

End Class

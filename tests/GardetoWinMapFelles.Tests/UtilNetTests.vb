Imports System.Windows.Forms
Imports Microsoft.Win32

Public Class UtilNetTests

    <Fact>
    Public Sub NumericComparisons()
        ' Both limits are inclusive, and non-numeric text is never between them.
        Assert.True(IsNumericBetween("5", 1, 5))
        Assert.False(IsNumericBetween("5.1", 1, 5))
        Assert.False(IsNumericBetween("x", 1, 5))
        Assert.False(IsNumericGT(3, 3))
        Assert.True(IsNumericGE(3, 3))
        ' Values are compared as numbers, so 3 and "3" are equal.
        Assert.False(IsNumericNE(3, "3"))
        Assert.True(IsNumericNE(3, 4))
    End Sub

    <Fact>
    Public Sub IsNumericValidByOperator()
        ' The value is compared against the limit using the given operator, with the limit passed
        ' as text.
        Assert.True(IsNumericValid(2, "1", ">"))
        Assert.False(IsNumericValid(1, "1", ">"))
        Assert.True(IsNumericValid(1, "1", ">="))
        Assert.False(IsNumericValid(1, "1", "<>"))
        Assert.False(IsNumericValid(5, "1", "<"))
        Using box As New MessageBoxCloser()
            ' Non-numeric input fails, and the True flag shows a message naming the operator and
            ' the limit.
            Assert.False(IsNumericValid("x", "2", ">", Nothing, True))
            Assert.Equal({"Invalid value. Value must be > 2"}, box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub TextBoxChecksSelectARejectedValue()
        Using form As New Form(), box As New MessageBoxCloser()
            Dim text As New TextBox With {.Text = "7"}
            form.Controls.Add(text)
            Assert.True(TextBox_IsNumeric(text))
            Assert.True(TextBox_IsNumericBetween(text, "1", "10"))
            Assert.True(TextBox_IsNumericValid(text, 6, ">="))
            Assert.Empty(box.Texts)
            text.Text = "12"
            ' On failure, the value is shown in a message and the text is selected, here both
            ' characters of "12".
            Assert.False(TextBox_IsNumericBetween(text, "1", "10", "Range"))
            Assert.Equal(2, text.SelectionLength)
            Assert.False(TextBox_IsNumericValid(text, 12, "<>"))
            text.Text = "x"
            Assert.False(TextBox_IsNumeric(text))
            ' The messages are collected in call order, and the label "Range" does not appear in
            ' the text.
            Assert.Equal({"Invalid value. Value must be between 1 and 10", "Invalid value. Value must be <> 12",
                          "Invalid value. Value must be a number"}, box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub FeatureNameParts()
        ' Only the part up to the first dot is stripped, so "A.B.C" keeps "B.C".
        Assert.Equal("ROADS", StripUsernameOffFeature("OWNER.ROADS"))
        Assert.Equal("B.C", StripUsernameOffFeature("A.B.C"))
        Assert.Equal("ROADS", StripUsernameOffFeature("ROADS"))
        ' The owner is the text before the first dot, or empty when there is none.
        Assert.Equal("OWNER", GetOraOwnerFromFeature("OWNER.ROADS"))
        Assert.Equal("", GetOraOwnerFromFeature("ROADS"))
    End Sub

    <Fact>
    Public Sub IsInstalledLooksForTheApplicationKey()
        ' Excel counts as installed only while Excel.Application exists under ClassesRoot. The key
        ' is removed afterwards even if an assertion fails.
        Registry.ClassesRoot.CreateSubKey("Excel.Application").Close()
        Try
            Assert.True(IsInstalled(MSApplications.EXCEL))
            Assert.False(IsInstalled(MSApplications.ACCESS))
        Finally
            Registry.ClassesRoot.DeleteSubKeyTree("Excel.Application")
        End Try
    End Sub

    <Fact>
    Public Sub DeleteSubKeyTreeRemovesTheTreeAndAcceptsAMissingKey()
        Registry.CurrentUser.CreateSubKey("Software\FellesTest\Child").Close()
        ' The key and its child are removed. Deleting a missing key still reports True.
        Assert.True(DeleteSubKeyTree("Software\FellesTest"))
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\FellesTest"))
        Assert.True(DeleteSubKeyTree("Software\FellesTest"))
    End Sub
End Class

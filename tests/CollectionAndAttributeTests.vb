Imports Xunit

<Documentation(Author:="Ann", CreationDate:="2026-12-01", Revision:="1.2")>
Public Class CollectionAndAttributeTests

    ''' <summary>
    ''' Add returns the parameter it stores, whether it is given an explicit key or only the
    ''' parameter, so Assert.Same can check identity on the result.
    ''' </summary>
    <Fact>
    Public Sub ParametersAreAddedFoundRemovedAndEnumerated()
        Dim params As New FFParameterCollection()
        Dim first As New FFParameter("@Type", "Error")
        Dim second As New FFParameter("@Code", 1001)
        Assert.Same(first, params.Add("@Type", first))
        Assert.Same(second, params.Add(second))

        Assert.Equal(2, params.Count())
        ' Item by number is one-based: index 1 is the first parameter added, and index 0 throws,
        ' as the next test shows.
        Assert.Same(first, params.Item(1))
        ' Key lookup ignores case, so "@TYPE" finds the parameter added under "@Type".
        Assert.Same(first, params.Item("@TYPE"))
        ' Enumeration yields the parameters in the order they were added.
        Assert.Equal(New Object() {first, second}, params.Cast(Of Object)())

        params.Remove("@type")
        ' After the first parameter is removed, the remaining one moves up to index 1.
        Assert.Same(second, params.Item(1))
        params.Remove(1)
        Assert.Equal(0, params.Count())

        params.Add(first)
        params.Add(second)
        params.Clear()
        Assert.Equal(0, params.Count())
    End Sub

    <Fact>
    Public Sub DuplicateKeyAndIndexOutOfRangeThrow()
        Dim params As New FFParameterCollection()
        params.Add("@Type", New FFParameter("@Type", "Error"))
        ' A key that differs only in case counts as a duplicate.
        Assert.Throws(Of ArgumentException)(Sub() params.Add("@type", New FFParameter("@type", "Other")))
        Assert.Throws(Of IndexOutOfRangeException)(Sub() params.Item(0))
        Assert.Throws(Of IndexOutOfRangeException)(Sub() params.Item(2))
        ' With one parameter stored, Remove(2) is out of range just as Item(2) is.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() params.Remove(2))
    End Sub

    <Fact>
    Public Sub DocumentationIsReadBackAndUnsetValuesAreNothing()
        Dim doc As DocumentationAttribute = GetType(CollectionAndAttributeTests).GetCustomAttributes(GetType(DocumentationAttribute), False)(0)
        Assert.Equal("Ann", doc.Author)
        Assert.Equal("2026-12-01", doc.CreationDate)
        Assert.Equal("1.2", doc.Revision)
        ' A property the attribute never set reads back as Nothing.
        Assert.Null(doc.Comment)
    End Sub

End Class

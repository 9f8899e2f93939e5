''' <summary>
''' Checks that glob_ConvertToCamelCase turns "LAST, FIRST" and "FIRST LAST" names of any case into
''' title-cased "First Last", capitalizes the letter after an apostrophe, and maps an empty string
''' to an empty string.
''' </summary>
Public Class CamelCaseTests

    <Fact>
    Public Sub BothNameForms_GiveFirstLast_KeepingTheApostrophe()
        Dim original As New clsConsole_ORIGINAL()
        Assert.Equal("John Smith", original.glob_ConvertToCamelCase("SMITH, JOHN"))
        Assert.Equal("John Smith", original.glob_ConvertToCamelCase("JOHN SMITH"))
        Assert.Equal("John O'Sullivan", original.glob_ConvertToCamelCase("o'sullivan, john"))
        Assert.Equal("John O'Sullivan", original.glob_ConvertToCamelCase("john o'sullivan"))
        Assert.Equal("", original.glob_ConvertToCamelCase(""))
    End Sub
End Class

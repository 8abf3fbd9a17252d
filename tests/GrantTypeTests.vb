''' <summary>
''' Tests saving, reading, updating, paging and deleting grant types through CC_GrantType, and the
''' full list CC_Reminder.GetGrantTypes returns. A repeated ID must fail with the database's
''' duplicate-entry text, and a blank threshold must come back as an empty string.
''' </summary>
Public Class GrantTypeTests

    <Fact>
    Public Sub SaveGrantType_IsReadBackByID()
        Dim objSaved As EC_GrantType = SaveNewGrantType("Disabled facilities", "45")

        Dim objRead As EC_GrantType = New CC_GrantType().GetGrantTypeByID(objSaved.GrantTypeID)

        Assert.Equal(objSaved.GrantTypeID, objRead.GrantTypeID)
        Assert.Equal("Disabled facilities", objRead.Description)
        ' Threshold is passed and compared as text.
        Assert.Equal("45", objRead.Threshold)
    End Sub

    <Fact>
    Public Sub SaveGrantType_SameIDAgain_ReturnsFalseWithTheDatabaseMessage()
        Dim objSaved As EC_GrantType = SaveNewGrantType("First", "10")
        Dim strErrorMsg As String = ""

        ' Saving the same object again repeats its GrantTypeID, so the save must fail and pass the
        ' duplicate-entry text back by reference.
        Assert.False(New CC_GrantType().SaveGrantType(objSaved, strErrorMsg))
        Assert.Contains("Duplicate entry '" & objSaved.GrantTypeID & "'", strErrorMsg)
    End Sub

    <Fact>
    Public Sub UpdateGrantType_ChangesDescriptionAndBlankThresholdBecomesNull()
        Dim objGrantType As EC_GrantType = SaveNewGrantType("Before", "30")
        objGrantType.Description = "After"
        ' A blank threshold is expected to be stored as null and read back as an empty string.
        objGrantType.Threshold = ""

        Assert.True(New CC_GrantType().UpdateGrantType(objGrantType))

        Dim objRead As EC_GrantType = New CC_GrantType().GetGrantTypeByID(objGrantType.GrantTypeID)
        Assert.Equal("After", objRead.Description)
        Assert.Equal("", objRead.Threshold)
    End Sub

    <Fact>
    Public Sub GetGrantTypes_GivesOnePageAndTheTotal()
        SaveNewGrantType("One", "1")
        SaveNewGrantType("Two", "2")

        AssertSecondPageAndTotal(AddressOf New CC_GrantType().GetGrantTypes)
    End Sub

    <Fact>
    Public Sub ReminderGetGrantTypes_ListsEveryGrantType()
        Dim objSaved As EC_GrantType = SaveNewGrantType("Listed", "")

        Dim objAll As DataSet = New CC_Reminder().GetGrantTypes()

        Assert.Contains(objSaved.GrantTypeID, Column(objAll.Tables(0), "GRANTTYPEID"))
        ' A row count equal to TOTAL shows CC_Reminder's list is not cut to a page.
        Assert.Equal(objAll.Tables(0).Rows.Count, CInt(objAll.Tables(1).Rows(0)("TOTAL")))
    End Sub

    <Fact>
    Public Sub DeleteGrantType_IsNeitherReadNorListed()
        Dim objGrantType As EC_GrantType = SaveNewGrantType("Gone", "5")

        Assert.True(New CC_GrantType().DeleteGrantOffice(objGrantType))

        Assert.Null(New CC_GrantType().GetGrantTypeByID(objGrantType.GrantTypeID).GrantTypeID)
        Assert.DoesNotContain(objGrantType.GrantTypeID, Column(New CC_Reminder().GetGrantTypes().Tables(0), "GRANTTYPEID"))
    End Sub

End Class

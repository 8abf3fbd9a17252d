''' <summary>
''' Checks that the reminder list holds the ten expected reminders in order, with the values of two
''' of their rows, and that Update stores a new threshold while saving a TTTRBRT of only spaces as
''' null. The update test keeps the row's old values and writes them back in Finally, so the shared
''' database is restored even when an assertion fails.
''' </summary>
Public Class ReminderTests

    <Fact>
    Public Sub GetReminders_GivesTheTenReminders()
        Dim objReminders As DataTable = New CC_Reminder().GetReminders().Tables(0)

        Assert.Equal(New String() {"VISIT", "APPLICATION", "SL21", "COMPLETION", "LAND", "MORTGAGE", "SL20", "ARCHSPEC", "ARCHWD", "PROOF"}, Column(objReminders, "NAME"))
        Assert.Equal("1", CStr(objReminders.Rows(1)("DEPENDSONGT")))
        Assert.Equal(28, CInt(objReminders.Rows(0)("THRESHOLD")))
        Assert.Equal(7, CInt(objReminders.Rows(0)("TTTRBRT")))
    End Sub

    <Fact>
    Public Sub Update_StoresThresholdsAndBlankBecomesNull()
        Dim objReminders As New CC_Reminder
        ' The tenth row is read before any change; the test treats it as the row of ReminderID 10.
        Dim objBefore As DataRow = objReminders.GetReminders().Tables(0).Rows(9)
        Dim objReminder As New EC_Reminder
        objReminder.ReminderID = 10
        objReminder.Threshold = "21"
        objReminder.TTTRBRT = "  "
        Try
            Assert.True(objReminders.Update(objReminder))

            Dim objRow As DataRow = objReminders.GetReminders().Tables(0).Rows(9)
            Assert.Equal(21, CInt(objRow("THRESHOLD")))
            Assert.Equal(DBNull.Value, objRow("TTTRBRT"))
        Finally
            objReminder.Threshold = objBefore("THRESHOLD").ToString()
            ' A null TTTRBRT turns into an empty string through ToString, so the restore depends
            ' on Update storing that blank as null again.
            objReminder.TTTRBRT = objBefore("TTTRBRT").ToString()
            objReminders.Update(objReminder)
        End Try
    End Sub

End Class

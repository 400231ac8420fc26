''' <summary>Status texts, and the database layer's rules that every job rests on.</summary>
Public Class StatusTests

    <Fact> Public Sub StatusText_InEachLanguage_AndEmptyForAnUnknownRegistration()
        ' Status 9 reads as completed in each language. An unknown registration or dispense gives
        ' an empty string, not an error.
        Dim v As New Visit(9)
        Assert.Equal("完成", v.Dispenser("tc").GetPatientRegStatus(v.RegID))
        Assert.Equal("完成", v.Dispenser("sc").GetPatientRegStatus(v.RegID))
        Assert.Equal("Completed", v.Dispenser("en").GetPatientRegStatus(v.RegID))
        Assert.Equal("", v.Dispenser().GetPatientRegStatus("no such id"))
        Assert.Equal("", v.Dispenser().GetPatientRegStatus_Disp("no such id", "1"))
    End Sub

    <Fact> Public Sub StatusText_InProgressRegistration_GivesTheDispensesOwnStatus()
        ' The registration is in progress at 8; dispense 1 is set to 7 and a second dispense is
        ' added at 9.
        Dim v As New Visit(8)
        v.AddDispense(2, 9)
        Exec("UPDATE dispense SET regStatus_id = 7 WHERE dispense_id = @p0 AND dispense_no = 1", v.DispID)
        ' For an in-progress registration, dispense 1 at 7 reports its own status in the chosen
        ' language.
        Assert.Equal("配藥", v.Dispenser("tc").GetPatientRegStatus(v.RegID, v.DispID, "1"))
        Assert.Equal("配药", v.Dispenser("sc").GetPatientRegStatus(v.RegID, v.DispID, "1"))
        Assert.Equal("Dispense", v.Dispenser("en").GetPatientRegStatus(v.RegID, v.DispID, "1"))
        ' Dispense 2 at 9 gets the registration's in-progress text here, while
        ' GetPatientRegStatus_Disp reads its own completed status.
        Assert.Equal("配藥中", v.Dispenser("tc").GetPatientRegStatus(v.RegID, v.DispID, "2"))
        Assert.Equal("配藥中", v.Dispenser("tc").GetPatientRegStatus(v.RegID))
        Assert.Equal("完成", v.Dispenser("tc").GetPatientRegStatus_Disp(v.DispID, "2"))
    End Sub

    <Fact> Public Sub FailedStatement_ReturnsFalse_AndLeavesALineInTheErrorLog()
        Dim sLog As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".TCMA", "ErrorLog.txt")
        ' A random table name makes the log line belong to this run alone.
        Dim sTable As String = "missing_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The statement fails on the missing table; bExNonQuery returns False instead of throwing
        ' and writes to ErrorLog.txt.
        Assert.False(New DLL_Connection.clsDB().bExNonQuery("UPDATE " & sTable & " SET x = 1", True, , "tcma"))
        Assert.Contains(sTable, IO.File.ReadAllText(sLog))
    End Sub

    <Fact> Public Sub Transaction_RolledBackChangesNothing_CommittedKeepsEveryRow_FailedStatementRollsBack()
        Dim v As New Visit()
        Dim db As New DLL_Connection.clsDB
        Dim setStock = Function(h As String, q As Integer) Command("UPDATE herb SET herb_stock = @p1 WHERE herb_id = @p0", {h, q})

        db.beginTransaction()
        Assert.True(db.bExNonQuery(setStock(v.HerbA, 1)))
        Assert.True(db.bExNonQuery(setStock(v.HerbB, 2)))
        ' Inside the transaction, the same database object sees its own uncommitted change.
        Assert.Equal("1", db.sExReader(Command("SELECT herb_stock FROM herb WHERE herb_id = @p0", {v.HerbA}), "herb_stock"))
        Assert.True(db.bRollBackTransaction())
        ' Stock reads through a separate object, and after the rollback it finds both herbs back
        ' at 100.
        Assert.Equal({100.0, 100.0}, {v.Stock(v.HerbA), v.Stock(v.HerbB)})

        db.beginTransaction()
        Assert.True(db.bExNonQuery(setStock(v.HerbA, 3)))
        ' The failing statement also undoes the earlier update in the same transaction, with no
        ' explicit rollback call.
        Assert.False(db.bExNonQuery("UPDATE herb SET no_such_column = 1", True, , "tcma"))
        Assert.Equal(100.0, v.Stock(v.HerbA))

        db.beginTransaction()
        Assert.True(db.bExNonQuery(setStock(v.HerbA, 4)))
        Assert.True(db.bExNonQuery(setStock(v.HerbB, 5)))
        Assert.True(db.bCommitTransaction(True))
        ' Both committed updates are visible from outside.
        Assert.Equal({4.0, 5.0}, {v.Stock(v.HerbA), v.Stock(v.HerbB)})
    End Sub

End Class

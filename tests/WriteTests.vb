''' <summary>Completing a dispense, status changes, undoing and the writes of medicine collection.</summary>
Public Class WriteTests

    ''' <summary>Marks a line as the dispensing screen does after a scan.</summary>
    Private Shared Sub Mark(ByVal d As DLL_Dispense.clsDispense, ByVal drv As DataRowView, ByVal pdQty As Double, ByVal ParamArray paCodes() As String)
        ' Each code must pass validateTheCode, which also sets the batch and expiry copied below,
        ' so the last code's values win.
        For Each sCode As String In paCodes
            Assert.True(d.validateTheCode(sCode, 1, Layout()))
            ' Codes pile up in dispHist_barCode, each ended by a semicolon; saving writes one
            ' history row per code.
            drv("dispHist_barCode") &= sCode & ";"
        Next
        drv("dispenseDtl_status") = "已調配"
        drv("dispenseDtl_dispense_qty") = pdQty
        drv("dispenseDtl_batch_no") = d.BatchNo
        drv("dispenseDtl_expiry_dt") = d.ExpiryDt
    End Sub

    ''' <summary>Each line as status,quantity,batch,expiry,void; CONCAT_WS leaves out what is NULL.</summary>
    Private Shared Function Lines(ByVal v As Visit, Optional ByVal piNo As Integer = 1) As String
        ' Sorting by herb_id puts HerbA's line first.
        Return String.Join("|", Query("SELECT CONCAT_WS(',', dispenseDtl_status, dispenseDtl_dispense_qty, dispenseDtl_batch_no, dispenseDtl_expiry_dt, dispenseDtl_void) FROM dispense_detail WHERE dispense_id = @p0 AND dispense_no = @p1 ORDER BY herb_id", v.DispID, piNo).Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Function

    <Fact> Public Sub Complete_StoresLinesStockHistoryAndStatuses_RegistrationWaitsForItsOtherDispense()
        Dim v As New Visit(7)
        v.AddDispense(2, 7)
        Dim d = v.Dispenser()
        Dim dv As DataView = d.readDispenseDetail(v.DispID, "1", "0")
        ' HerbA receives 6.2 g against 6 prescribed. HerbB gets two GS1 scans, the second with
        ' 290100, which reads 2029-01-31.
        Mark(d, dv(0), 6.2, v.HerbA & ",B1,20281231,6.2,1")
        Mark(d, dv(1), 0, ScanTests.Gs1(v.HerbB), ScanTests.Gs1(v.HerbB, "290100"))
        Assert.True(d.isCompleteAllDispDetail(dv))
        Assert.True(d.updateHerbDetail(dv, "staff", "S1", "職員", "职员", "Staff", Nothing, Layout()))

        ' HerbB keeps the batch with its pack label and the last scan's expiry.
        Assert.Equal("已調配,6.2,B1,2028-12-31,0|已調配,0,24B07 外包装序号:P01,2029-01-31,0", Lines(v))
        ' HerbA loses the 6.2 given: 100 - 6.2 = 93.8. HerbB loses 20, although its line holds 0.
        Assert.Equal({93.8, 80.0}, {v.Stock(v.HerbA), v.Stock(v.HerbB)})
        ' There is one history row per code. GS1 rows take weight and ratio from the code, and the
        ' history keeps the bare batch.
        Assert.Equal({v.HerbA & ",B1,20281231,6.2,1", v.HerbB & ",24B07,20281231,20,1.5", v.HerbB & ",24B07,20290131,20,1.5"},
                     Query("SELECT CONCAT_WS(',', dispHist_item_id, dispHist_batch_no, dispHist_expiry_dt, dispHist_weight, dispHist_ratio) FROM dispense_history WHERE dispense_id = @p0 AND pat_id = @p1 AND dispHist_staff = 'staff' ORDER BY dispHist_id", v.DispID, v.PatID).Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.Equal("9,職員,职员,Staff", Value("SELECT CONCAT_WS(',', regStatus_id, dispense_staff_tc, dispense_staff_sc, dispense_staff_en) FROM dispense WHERE dispense_id = @p0 AND dispense_no = 1", v.DispID))
        ' The registration moves to 8, not 9, because dispense 2 is still at 7.
        Assert.Equal(8, v.Status())

        d.DispenseNo = "2"
        ' Completing from the list saves no scans: quantities stay 0 and batches empty, yet stock
        ' falls again by 6 and 20.
        Assert.True(d.compeleteDispInList(v.DispID, "2", "staff", "S1", "職員", "职员", "Staff", Nothing, "0"))
        Assert.Equal("已調配,0,0|已調配,0,0", Lines(v, 2))
        ' Rounding hides float error in 93.8 - 6.
        Assert.Equal({87.8, 60.0}, {Math.Round(v.Stock(v.HerbA), 6), v.Stock(v.HerbB)})
        ' With no dispense left open, the registration reaches 9.
        Assert.Equal({9, 9}, {v.Status(2), v.Status()})
    End Sub

    <Fact> Public Sub Complete_GoesTo11ForCollection_And5ForPayDispense()
        Dim v As New Visit(7)
        ' With the third Dispenser argument 1, completion sends dispense and registration to 11;
        ' the extra final argument 1 below sends both to 5.
        Dim d = v.Dispenser(, , 1)
        Assert.True(d.compeleteDispInList(v.DispID, "1", "staff", "S1", "職員", "职员", "Staff", Nothing, "0"))
        Assert.Equal({11, 11}, {v.Status(1), v.Status()})
        v = New Visit(7)
        d = v.Dispenser()
        Assert.True(d.compeleteDispInList(v.DispID, "1", "staff", "S1", "職員", "职员", "Staff", Nothing, "0", 1))
        Assert.Equal({5, 5}, {v.Status(1), v.Status()})
    End Sub

    <Fact> Public Sub Complete_ShortStockOrAFailedStatement_ChangesNothing()
        Dim v As New Visit(7)
        ' HerbB has 19 in stock against 20 needed, so completion warns once and changes nothing.
        Exec("UPDATE herb SET herb_stock = 19 WHERE herb_id = @p0", v.HerbB)
        Dim d = v.Dispenser()
        Using oAnswer As New Answer
            Assert.False(d.compeleteDispInList(v.DispID, "1", "staff", "S1", "職員", "职员", "Staff", Nothing, "0"))
            Assert.Equal(1, oAnswer.Count)
        End Using
        Dim sPending As String = "未調配,0,0|未調配,0,0"
        Assert.Equal(sPending, Lines(v))
        Assert.Equal({100.0, 19.0, 7, 7}, {v.Stock(v.HerbA), v.Stock(v.HerbB), v.Status(1), v.Status()})

        Dim dv As DataView = d.readDispenseDetail(v.DispID, "1", "0")
        Mark(d, dv(0), 6)
        ' Marking 19 fits the stock of 19, so only the long code can stop this save.
        Mark(d, dv(1), 19)
        ' With this code the save fails, and updateHerbDetail leaves lines, stock and statuses as
        ' they were.
        dv(1)("dispHist_barCode") = New String("9"c, 300) & ";"
        Assert.False(d.updateHerbDetail(dv, "staff", "S1", "職員", "职员", "Staff", Nothing, Layout()))
        Assert.Equal(sPending, Lines(v))
        Assert.Equal({100.0, 19.0, 7, 7}, {v.Stock(v.HerbA), v.Stock(v.HerbB), v.Status(1), v.Status()})
        ' One pending line is enough for isCompleteAllDispDetail to say no.
        dv(0)("dispenseDtl_status") = "未調配"
        Assert.False(d.isCompleteAllDispDetail(dv))
    End Sub

    <Fact> Public Sub CompleteAllDisp_ChangesTheRegistrationOnlyForItsLastDispenseInProgress()
        Dim v As New Visit(7)
        Dim d = v.Dispenser()
        ' When this is the registration's only dispense, completing it moves the registration to
        ' 9.
        Assert.True(d.isCompleteAllDisp(d.readDispenseList(KEY, False, v.Day), v.RegID, 9, "staff"))
        Assert.Equal(9, v.Status())
        v = New Visit(7)
        ' A second dispense still in progress at 8 keeps the registration at 7; the list's filter
        ' is cleared and both rows remain.
        v.AddDispense(2, 8)
        d = v.Dispenser()
        Dim dvList As DataView = d.readDispenseList(KEY, False, v.Day)
        Assert.True(d.isCompleteAllDisp(dvList, v.RegID, 9, "staff"))
        Assert.Equal({7, 2, ""}, {v.Status(), dvList.Count, dvList.RowFilter})
    End Sub

    <Fact> Public Sub StatusChanges_ChangeTheRowsTheyName()
        Dim v As New Visit(7)
        v.AddDispense(2, 7)
        Dim d = v.Dispenser(, , 1)
        Dim db As New DLL_Connection.clsDB
        Assert.True(d.insertTmpStatus(v.RegID, 7))
        Assert.True(d.updateStatus(v.RegID, 8, "staff"))
        Assert.Equal(8, v.Status())
        Assert.True(d.updateStatus(db, v.RegID, 9, "staff"))
        ' updateDispStatus also accepts Nothing for the database object.
        Assert.True(d.updateDispStatus(Nothing, v.DispID, "1", 11, "staff"))
        ' This overload also stores the staff id on the dispense.
        Assert.True(d.updateDispStatus(v.DispID, "2", 9, "staff", "S1", "職員", "职员", "Staff"))
        Assert.Equal({9, 11, 9}, {v.Status(), v.Status(1), v.Status(2)})
        Assert.Equal("S1", Value("SELECT dispense_staff_id FROM dispense WHERE dispense_id = @p0 AND dispense_no = 2", v.DispID))
        ' updateDispStatusByRegID sets every dispense of the registration at once.
        Assert.True(d.updateDispStatusByRegID(db, v.RegID, 8, "staff"))
        Assert.Equal({8, 8}, {v.Status(1), v.Status(2)})
        ' Moving the location with the last argument 1 also sets both dispenses to 11.
        Assert.True(d.updateDispDB(db, "location_id", "2", False, v.RegID, "staff", 1))
        Assert.Equal({11, 11}, {v.Status(1), v.Status(2)})
        Assert.Equal(2, Value("SELECT MAX(location_id) FROM dispense WHERE reg_id = @p0 AND location_id = 2", v.RegID))
        Assert.True(d.updateOrder(v.RegID, "reg_disp_order", 3))
        Assert.Equal(3, Value("SELECT reg_disp_order FROM registration WHERE reg_id = @p0", v.RegID))
        ' rollBackStatus returns the registration and dispense 1 to 7 and leaves dispense 2 at 11.
        Assert.True(d.rollBackStatus(v.RegID, "staff", "職員", "S1", "职员", "Staff", v.DispID, "1"))
        Assert.Equal({7, 7, 11}, {v.Status(), v.Status(1), v.Status(2)})
    End Sub

    <Fact> Public Sub Undo_VoidsResetsAndGivesStockBack()
        Dim v As New Visit(9)
        ' Line A is marked as dispensed, 6 g of batch B1, so the void has stock to give back.
        Exec("UPDATE dispense_detail SET dispenseDtl_status = '已調配', dispenseDtl_dispense_qty = 6, dispenseDtl_batch_no = 'B1' WHERE herb_id = @p0", v.HerbA)
        Dim d = v.Dispenser()
        Dim db As New DLL_Connection.clsDB
        ' With the fifth argument 0, HerbA gets its 6 back and the dispense goes to 10. The lines
        ' keep their data but are flagged void; pending HerbB returns nothing.
        Assert.True(d.voidDispense(db, v.RegID, v.DispID, "1", "wrong herb", 0, "職員", "职员", "Staff", "0"))
        Assert.Equal({106.0, 100.0, 10}, {v.Stock(v.HerbA), v.Stock(v.HerbB), v.Status(1)})
        Assert.Equal("wrong herb,職員,职员,Staff", Value("SELECT CONCAT_WS(',', dispense_void_reason, dispense_void_by_tc, dispense_void_by_sc, dispense_void_by_en) FROM dispense WHERE dispense_id = @p0", v.DispID))
        Assert.Equal("已調配,6,B1,1|未調配,0,1", Lines(v))
        ' Called again with 1, no stock is returned a second time.
        Assert.True(d.voidDispense(db, v.RegID, v.DispID, "1", "again", 1, "職員", "职员", "Staff", "0"))
        Assert.Equal(106.0, v.Stock(v.HerbA))

        Dim dv As DataView = d.readDispenseDetail(v.DispID, "1", "0")
        ' recoverHerbStock adds back the prescribed totals whatever the lines hold: 106 + 6 and
        ' 100 + 20.
        Assert.True(d.recoverHerbStock(dv, "staff"))
        Assert.Equal({112.0, 120.0}, {v.Stock(v.HerbA), v.Stock(v.HerbB)})
        ' resetDispDetail changes the view only, while dispense_resetHerbDB stores pending status
        ' and 0 and clears the batch, keeping the void flag.
        Assert.True(d.resetDispDetail(dv))
        Assert.Equal("已調配,6,B1,1|未調配,0,1", Lines(v))
        Assert.True(d.dispense_resetHerbDB(dv, "staff"))
        Assert.Equal("未調配,0,1|未調配,0,1", Lines(v))

        ' Together the two calls take the redispense count from the 2 a Visit stores to 1.
        Assert.True(d.rollbackRedispenseCount(db, v.PresID, 0))
        Assert.True(d.rollbackRedispenseCount(db, v.PresID, 1))
        Assert.Equal(1, Value("SELECT pres_redispense_times FROM prescription WHERE pres_id = @p0", v.PresID))
    End Sub

    <Fact> Public Sub Collection_ChangesDispensesAndRegistrationTogether()
        Dim v As New Visit(11)
        v.AddDispense(2, 11)
        Dim d = v.Dispenser(, , 1)
        ' The named dispense and the registration go to 9, while the other dispense stays at 11.
        Assert.True(d.updateGetMedStatus(v.RegID, v.DispID, "1", 9, 9, "staff"))
        Assert.Equal({9, 11, 9}, {v.Status(1), v.Status(2), v.Status()})
        ' rollBackGetMedStatus puts the registration and every dispense back to 11.
        Assert.True(d.rollBackGetMedStatus(v.RegID, 11, 11, "staff"))
        Assert.Equal({11, 11, 11}, {v.Status(1), v.Status(2), v.Status()})
    End Sub

End Class

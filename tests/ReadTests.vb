''' <summary>The day's worklist, one dispense, settings and the reads of medicine collection.</summary>
Public Class ReadTests

    <Fact> Public Sub Worklist_dbType0_ListsTheDaysDispenses_AndDecryptsNamesInTheClient()
        ' Status 7 is listed by default. The status 9 visit appears only when readDispenseList
        ' gets True, and the visit a day later appears in neither list.
        Dim v As New Visit(7)
        Dim vDone As New Visit(9, v.Day)
        Dim vOtherDay As New Visit(7, v.Day.AddDays(1))
        Dim d = v.Dispenser("tc", 0)
        ' Each Visit has a day of its own unless given one, so filtering on v.Day sees only this
        ' test's rows.
        Dim dv As DataView = d.readDispenseList(KEY, False, v.Day)
        Assert.Equal({v.RegID}, dv.Cast(Of DataRowView).Select(Function(r) r("reg_id")))
        ' Under dbType 0 the names arrive still encrypted with KEY and the list decrypts them, so
        ' the grid shows plain text.
        Assert.Equal({"配藥", v.PatID, v.PresID, "1", "陳大文", "李醫師"}, GridTests.Shown(AddressOf d.addDispCloumns, dv))
        Assert.Equal("Chan Tai Man", dv(0)("pat_eng_name"))
        ' OrderBy on a Boolean puts False first, so v's row leads whatever order the query
        ' returned.
        Assert.Equal({v.RegID, vDone.RegID}, d.readDispenseList(KEY, True, v.Day).Cast(Of DataRowView).Select(Function(r) r("reg_id")).OrderBy(Function(r) r <> v.RegID))
    End Sub

    <Fact> Public Sub Worklist_OtherDbType_DecryptsInTheSQL_ShowsLocation_AndPayDispenseListsStatus5()
        Dim v As New Visit(7)
        Dim vPaid As New Visit(5, v.Day)
        Dim d = v.Dispenser("en", 1)
        Dim dv As DataView = d.readDispenseList(KEY, False, v.Day)
        ' In English the visible name is the English one, and the location name comes last because
        ' dbType 1 shows it.
        Assert.Equal({"配藥", v.PatID, v.PresID, "1", "Chan Tai Man", "李醫師", "總店"}, GridTests.Shown(AddressOf d.addDispCloumns, dv))
        ' The Chinese name is still present in its hidden column, decrypted as well.
        Assert.Equal("陳大文", dv(0)("pat_chi_name"))
        ' With the last argument 0 only the status 7 visit counts; 1 also lists the status 5
        ' visit, giving 2 rows.
        Assert.Equal(1, d.readDispenseList(KEY, True, v.Day, 0).Count)
        Assert.Equal(2, d.readDispenseList(KEY, True, v.Day, 1).Count)
    End Sub

    <Fact> Public Sub OneDispense_ReadsPatientDispenseLinesAndPrescription()
        Dim v As New Visit(7)
        ' This prescription stores 0 and NULL where a Visit stores 1 and 2, and isDispensable
        ' refuses it below.
        Exec("INSERT INTO prescription VALUES (@p0, 'C', 0, NULL)", "X" & v.Id)
        ' readPatInfo must give plain names under both dbTypes.
        For Each iDBType As Integer In {0, 1}
            Dim dvPat As DataView = v.Dispenser(, iDBType).readPatInfo(v.PatID, KEY)
            Assert.Equal({"陳大文", "Chan Tai Man"}, {dvPat(0)("pat_chi_name"), dvPat(0)("pat_eng_name")})
        Next
        Dim d = v.Dispenser()
        Dim dt As DataTable = d.readDispense(v.RegID).DataTable
        ' Values are compared as strings so that numeric and text columns match alike.
        Assert.Equal({v.RegID, v.DispID, "1", "7", "1"}, {"reg_id", "dispense_id", "dispense_no", "regStatus_id", "disp_at_site"}.Select(Function(c) dt.Rows(0)(c).ToString))
        Assert.Equal(v.PresID, d.readDispense(v.DispID, "1")(0)("pres_id"))
        ' Skip(2).Take(4) keeps name, brand, type and quantity; dropping the empty ones leaves the
        ' name and the total 6 shown as 6.0.
        Assert.Equal({"黃芪", "6.0"}, GridTests.Shown(AddressOf d.addDispDetailColumns, d.readDispenseDetail(v.DispID, "1", "0")).Skip(2).Take(4).Where(Function(s) s <> ""))
        ' With the last argument 1 the detail names come in English.
        Assert.Equal({"Astragalus", "Angelica"}, d.readDispenseDetail(v.DispID, "1", "1").Cast(Of DataRowView).Select(Function(r) r("dispenseDtl_name")))
        Assert.Equal(2, d.dtRecoverStock(v.DispID, "1", "0").Rows.Count)
        Assert.Equal(v.PatID, d.fetchDispInfo(v.DispID, "1").Rows(0)("pat_id"))
        Assert.Equal(2, d.fetchDispDtl(v.DispID, "1").Rows.Count)
        ' Location 1 is the only location a Visit inserts.
        Assert.Equal("1", d.getRegLocationID(v.DispID))
        Assert.True(d.isDispensable(v.PresID))
        Assert.False(d.isDispensable("X" & v.Id))
    End Sub

    <Fact> Public Sub Settings_ReadFromGeneralSetting_MissingGivesMinusOne()
        Dim d = New Visit().Dispenser()
        Dim dvDtl As DataView = d.readDispenseDetail(d.DispenseID, "1", "0")
        ' Both limits are rounded to six places, so float error in the percentages cannot fail the
        ' comparison.
        Dim bound = Function(sHerb As String) d.calDispBound(dvDtl, Query("SELECT @p0 AS herb_id", sHerb).DefaultView).Select(Function(x) Math.Round(x, 6))
        ' 6 g lies below the threshold of 10 and takes 10 %; 20 g takes 5 %.
        Assert.Equal({5.4, 6.6}, bound(dvDtl(0)("herb_id")))
        ' 20 g at 5 % gives 19 to 21.
        Assert.Equal({19.0, 21.0}, bound(dvDtl(1)("herb_id")))
        Assert.False(d.PackMachine)
        Assert.Equal(10.0, d.readGenSetVal("dispense_threshold"))
        ' A name absent from general_setting gives -1 rather than an exception.
        Assert.Equal(-1, d.readGenSetVal("no_such_setting"))
        ' With True the setting is read as text rather than as a number.
        Assert.Equal("請核對藥物名稱及數量", d.readGenSetVal("dispense_notice", True))
        d.setDispenseNotice()
        Assert.Equal("請核對藥物名稱及數量", d.Notice)
        Assert.True(d.GetPayDispSetting(0))
        Assert.False(d.GetPayDispSetting(1))
    End Sub

    <Fact> Public Sub Settings_AbsoluteMethodAndPackingMachine()
        ' These settings are shared by every test; parallel runs are off for the assembly, and the
        ' Finally puts both back to 0 even when an assert fails.
        Exec("UPDATE general_setting SET genSet_val = '1' WHERE genSet_name IN ('dispense_less_thre_method', 'packing_machine_installed')")
        Try
            Dim d = New Visit().Dispenser()
            Dim dvDtl As DataView = d.readDispenseDetail(d.DispenseID, "1", "0")
            ' With the absolute method, 10 is taken off and added, so 6 g gives -4 to 16.
            Assert.Equal({-4.0, 16.0}, d.calDispBound(dvDtl, dvDtl))
            Assert.True(d.PackMachine)
        Finally
            Exec("UPDATE general_setting SET genSet_val = '0' WHERE genSet_name IN ('dispense_less_thre_method', 'packing_machine_installed')")
        End Try
    End Sub

    <Fact> Public Sub Balance_TakesCOMPortFromTheConfig()
        ' The config file in the user's documents folder is read first and written back in the
        ' Finally, because the test edits it in place.
        Dim sConfig As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".TCMA", "Config")
        Dim sKept As String = IO.File.ReadAllText(sConfig)
        Dim d = New Visit().Dispenser()
        Try
            d.setBalance()
            ' With an empty COMPort value no balance is set, and the port reads -1.
            Assert.Equal({"False", "-1"}, {d.BalanceSet.ToString, d.ComPort})
            ' The replacement matches only when the empty value follows an LF and four spaces;
            ' otherwise the file is unchanged and the next assert fails.
            IO.File.WriteAllText(sConfig, sKept.Replace("<name>COMPort</name>" & vbLf & "    <value></value>", "<name>COMPort</name><value>COM3</value>"))
            d.setBalance()
            Assert.Equal({"True", "COM3"}, {d.BalanceSet.ToString, d.ComPort})
        Finally
            IO.File.WriteAllText(sConfig, sKept)
        End Try
    End Sub

    <Fact> Public Sub Collection_ListsRegistrationsToCollect_AndTheirDispenses()
        ' Status 11 waits for collection and 9 is collected. Both use today because readGetMedList
        ' takes no day.
        Dim v As New Visit(11, Date.Today)
        Dim vCollected As New Visit(9, Date.Today)
        Dim d = v.Dispenser()
        Dim dv As DataView = d.readGetMedList(KEY, False, True).DataView
        ' The filter narrows the result to this test's two registrations, since other rows of
        ' today may exist.
        dv.RowFilter = "reg_id IN ('" & v.RegID & "', '" & vCollected.RegID & "')"
        ' The collection layout shows the consult id, which is C plus the visit's id.
        Assert.Equal({"待取藥", "C" & v.Id, v.PatID, "陳大文", "李醫師"}, GridTests.Shown(AddressOf d.addGetMedpCloumns, dv))
        Assert.Equal(1, dv.Count)
        dv = d.readGetMedList(KEY, True, True).DataView
        dv.RowFilter = "reg_id IN ('" & v.RegID & "', '" & vCollected.RegID & "')"
        Assert.Equal(2, dv.Count)
        ' A dispense is listed as its id, a dash and its number.
        Assert.Equal({v.DispID & "-1", "待取藥"}, GridTests.Shown(AddressOf d.addGetMedDispenseColumns, d.readGetMedDispList(v.RegID).DataView))
    End Sub

End Class

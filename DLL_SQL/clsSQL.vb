''' <summary>
''' The SQL of the dispensing library: each builder returns a MySqlCommand whose values are
''' parameters, for clsDB to run. Status names come in the clinic program's language, the Language
''' setting of the Config file (tc, sc or en).
''' </summary>
Public Class clsSQL

    Private Const LINE_KEY As String = " WHERE dispense_id = @disp AND dispense_no = @no AND herb_id = @herb"
    ''' <summary>
    ''' Built once when a clsSQL is created, from the Language setting that statusLanguage reads
    ''' from the Config file. For example, Language "en" gives "rs.regStatus_name_en AS
    ''' regStatus_name". The alias keeps the result column's name the same in every language, so
    ''' screens bind to regStatus_name whatever the language; a changed setting reaches only
    ''' instances created afterwards.
    ''' </summary>
    Private sStatusName As String = "rs.regStatus_name_" & statusLanguage() & " AS regStatus_name"

#Region "reads"

    ''' <summary>
    ''' The dispenses of the registrations of one day: those to dispense (7) and in progress (8), with
    ''' pbShowComplete also the completed ones (9, 11 for collection, and 5 in the pay-dispense flow).
    ''' With a key the names come decrypted.
    ''' </summary>
    Public Function fetchDispList(ByVal pbShowComplete As Boolean, ByVal pdtDate As Date, Optional ByVal psEncryptKey As String = "", Optional ByVal piPayDisp As Integer = 0) As MySqlCommand
        ' The status list is spliced into the text as literals, and every choice is a constant
        ' here. For example, pbShowComplete True with piPayDisp 1 gives "7, 8, 9, 11, 5"; any
        ' other piPayDisp acts as 0. With pbShowComplete False, piPayDisp has no effect.
        Dim sStatus As String = If(Not pbShowComplete, "7, 8", If(piPayDisp = 1, "7, 8, 9, 11, 5", "7, 8, 9, 11"))
        ' The inner joins drop a dispense whose registration, patient or status row is missing.
        ' The left joins keep a dispense without a prescription, consultation or location, leaving
        ' those columns null. pdtDate.Date drops the time of day before it is passed as @date.
        Return newCommand("SELECT " & sStatusName & ", d.regStatus_id, r.pat_id, d.pres_id, d.dispense_no, " & patNames(psEncryptKey) & ", c.consult_cmp_name, d.reg_id, d.dispense_id, c.consult_id, r.reg_disp_order, l.location_name" &
                          " FROM dispense d JOIN registration r ON r.reg_id = d.reg_id JOIN patient p ON p.pat_id = r.pat_id JOIN reg_status rs ON rs.regStatus_id = d.regStatus_id" &
                          " LEFT JOIN prescription pr ON pr.pres_id = d.pres_id LEFT JOIN consultation c ON c.consult_id = pr.consult_id LEFT JOIN location l ON l.location_id = d.location_id" &
                          " WHERE r.reg_date = @date AND d.regStatus_id IN (" & sStatus & ") ORDER BY r.reg_disp_order, d.dispense_id, d.dispense_no",
                          "@date", pdtDate.Date, "@key", psEncryptKey)
    End Function

    Public Function dispense_readPatInfo(ByVal psPatID As String, ByVal psEncryptKey As String) As MySqlCommand
        ' The name columns are the stored ones, or decrypted ones under the same names when
        ' psEncryptKey is not empty (see patNames).
        Return newCommand("SELECT p.pat_id, " & patNames(psEncryptKey) & " FROM patient p WHERE p.pat_id = @pat", "@pat", psPatID, "@key", psEncryptKey)
    End Function

    ''' <summary>
    ''' Every dispense of one registration. The overload below reads a single dispense by its id and
    ''' number, and the two are told apart by their argument count.
    ''' </summary>
    Public Function dispense_readDispense(ByVal psRegID As String) As MySqlCommand
        Return newCommand("SELECT d.*, " & sStatusName & " FROM dispense d JOIN reg_status rs ON rs.regStatus_id = d.regStatus_id WHERE d.reg_id = @reg ORDER BY d.dispense_id, d.dispense_no", "@reg", psRegID)
    End Function

    Public Function dispense_readDispense(ByVal psDispID As String, ByVal psDispNo As String) As MySqlCommand
        ' dispense_id and dispense_no together identify one dispense, so this returns at most one
        ' row.
        Return newCommand("SELECT d.*, " & sStatusName & " FROM dispense d JOIN reg_status rs ON rs.regStatus_id = d.regStatus_id WHERE d.dispense_id = @disp AND d.dispense_no = @no", "@disp", psDispID, "@no", psDispNo)
    End Function

    ''' <summary>
    ''' A dispense's lines. psItemEngName "1", "Y" or "True" names the items in English, anything else
    ''' in Chinese. dispHist_barCode starts empty: the screen adds each code that it scans, ending in ";".
    ''' </summary>
    Public Function dispense_readDispDetail(ByVal psDispID As String, ByVal psDispNo As String, ByVal psItemEngName As String) As MySqlCommand
        ' The database makes the language choice from @eng, one parameter. dispenseDtl_combo is
        ' selected twice, once as dispense_combo and once under its own name, so the row carries
        ' both names. The left join keeps a line whose herb row is missing, with a null name.
        Return newCommand("SELECT dd.dispenseDtl_status, dd.herb_id, IF(@eng IN ('1', 'Y', 'True'), h.herb_eng_name, h.herb_chi_name) AS dispenseDtl_name, dd.dispenseDtl_brand, dd.dispenseDtl_combo AS dispense_combo," &
                          " dd.dispenseDtl_each_pres_qty, dd.dispenseDtl_pres_qty, dd.dispenseDtl_unit, dd.dispenseDtl_batch_no, dd.dispenseDtl_expiry_dt, dd.dispenseDtl_remark, dd.dispense_id, dd.dispense_no," &
                          " dd.dispenseDtl_combo, dd.dispenseDtl_dispense_qty, dd.dispenseDtl_barcode, CAST('' AS CHAR(255)) AS dispHist_barCode" &
                          " FROM dispense_detail dd LEFT JOIN herb h ON h.herb_id = dd.herb_id WHERE dd.dispense_id = @disp AND dd.dispense_no = @no ORDER BY dd.herb_id",
                          "@disp", psDispID, "@no", psDispNo, "@eng", psItemEngName)
    End Function

    ''' <summary>The lines of a hand dispense: the same columns, dispenseDtl_each_pres_qty among them.</summary>
    Public Function dispense_readHandDispDetail(ByVal psDispID As String, ByVal psDispNo As String, ByVal psItemEngName As String) As MySqlCommand
        ' Returns the same command as dispense_readDispDetail, so hand and scanned dispenses read
        ' identical columns.
        Return dispense_readDispDetail(psDispID, psDispNo, psItemEngName)
    End Function

    Public Function fetchDispInfo(ByVal psDispID As String, ByVal psDispNo As String) As MySqlCommand
        ' Unlike fetchDispList, this takes every dispense column plus the registration's patient
        ' and date, and it does not filter by status.
        Return newCommand("SELECT d.*, r.pat_id, r.reg_date, pr.consult_id, c.consult_cmp_name, l.location_name FROM dispense d JOIN registration r ON r.reg_id = d.reg_id" &
                          " LEFT JOIN prescription pr ON pr.pres_id = d.pres_id LEFT JOIN consultation c ON c.consult_id = pr.consult_id LEFT JOIN location l ON l.location_id = d.location_id" &
                          " WHERE d.dispense_id = @disp AND d.dispense_no = @no", "@disp", psDispID, "@no", psDispNo)
    End Function

    Public Function fetchDispDtl(ByVal psDispID As String, ByVal psDispNo As String) As MySqlCommand
        ' Both herb names are returned, so the caller picks the language instead of the query.
        Return newCommand("SELECT dd.*, h.herb_chi_name, h.herb_eng_name FROM dispense_detail dd LEFT JOIN herb h ON h.herb_id = dd.herb_id WHERE dd.dispense_id = @disp AND dd.dispense_no = @no ORDER BY dd.herb_id",
                          "@disp", psDispID, "@no", psDispNo)
    End Function

    Public Function dispense_readPrescription(ByVal psPresID As String) As MySqlCommand
        ' Every prescription column for one pres_id.
        Return newCommand("SELECT * FROM prescription WHERE pres_id = @pres", "@pres", psPresID)
    End Function

    Public Function dispense_readGeneralSetting(ByVal psName As String) As MySqlCommand
        ' A missing setting gives no row; clsDB.sExReader then returns "".
        Return newCommand("SELECT genSet_val FROM general_setting WHERE genSet_name = @name", "@name", psName)
    End Function

    Public Function getPayDispSetting() As MySqlCommand
        ' The same read as dispense_readGeneralSetting, with the setting's name fixed to
        ' pay_dispense.
        Return dispense_readGeneralSetting("pay_dispense")
    End Function

    Public Function dispense_readHerb(ByVal psCode As String, ByVal pbByBarcode As Boolean) As MySqlCommand
        ' Only the code is a parameter; the column name comes from one of two literals chosen by
        ' pbByBarcode.
        Return newCommand("SELECT * FROM herb WHERE " & If(pbByBarcode, "herb_barcode", "herb_id") & " = @code", "@code", psCode)
    End Function

    ''' <summary>The herb's stock less the line's quantity, as result: negative when the stock is short.</summary>
    Public Function dispense_chkHerbStk(ByVal pdrvDetail As DataRowView) As MySqlCommand
        ' The quantity comes from lineQty, the same rule that dispense_updateHerbStk deducts with,
        ' so the check and the deduction agree. For example, stock 100 with dispensed 0 and
        ' prescribed 120 gives -20. An unknown herb_id gives no row.
        Return newCommand("SELECT herb_stock - @qty AS result FROM herb WHERE herb_id = @herb", "@qty", lineQty(pdrvDetail), "@herb", pdrvDetail("herb_id"))
    End Function

    ''' <summary>
    ''' The registrations whose medicine waits for collection (11), with pbShowAll also those
    ''' collected (9), with pbShowToday only today's.
    ''' </summary>
    Public Function getMedicine_readList(ByVal psEncryptKey As String, ByVal pbShowAll As Boolean, ByVal pbShowToday As Boolean) As MySqlCommand
        ' The status filtered and shown here is the registration's, not a dispense's. The
        ' consultation is joined by reg_id, so a registration with several consultations yields
        ' one row per consultation. CURDATE() is the database server's date, not the client's.
        Return newCommand("SELECT r.regStatus_id, " & sStatusName & ", c.consult_id, r.pat_id, " & patNames(psEncryptKey) & ", c.consult_cmp_name, r.reg_id" &
                          " FROM registration r JOIN patient p ON p.pat_id = r.pat_id JOIN reg_status rs ON rs.regStatus_id = r.regStatus_id LEFT JOIN consultation c ON c.reg_id = r.reg_id" &
                          " WHERE r.regStatus_id IN (" & If(pbShowAll, "9, 11", "11") & ")" & If(pbShowToday, " AND r.reg_date = CURDATE()", "") & " ORDER BY r.reg_disp_order, r.reg_id",
                          "@key", psEncryptKey)
    End Function

    Public Function readGetMedDispList(ByVal psRegID As String) As MySqlCommand
        ' For example, dispense_id 123 with dispense_no 2 gives dispense_id_long "123-2".
        Return newCommand("SELECT d.dispense_id, d.dispense_no, CONCAT(d.dispense_id, '-', d.dispense_no) AS dispense_id_long, d.regStatus_id, " & sStatusName &
                          " FROM dispense d JOIN reg_status rs ON rs.regStatus_id = d.regStatus_id WHERE d.reg_id = @reg ORDER BY d.dispense_id, d.dispense_no", "@reg", psRegID)
    End Function

    ''' <summary>The statuses that insertTmpStatus remembered for the registration, the latest first.</summary>
    Public Function readTmpStatus(ByVal psRegID As String) As MySqlCommand
        ' insertTmpStatus only appends, so one registration can have several rows here.
        Return newCommand("SELECT regStatus_id FROM tmp_status WHERE reg_id = @reg ORDER BY tmpStatus_id DESC", "@reg", psRegID)
    End Function

#End Region

#Region "writes"

    ''' <summary>Stores a line as the screen holds it: status, dispensed quantity, batch, expiry and barcode.</summary>
    Public Function dispense_updateHerbDB(ByVal pdrvDetail As DataRowView, ByVal psStaff As String) As MySqlCommand
        ' Every SET value and the key are read from the row as the screen left it. A DBNull cell,
        ' such as an empty expiry, is passed as NULL.
        Return newCommand("UPDATE dispense_detail SET dispenseDtl_status = @status, dispenseDtl_dispense_qty = @qty, dispenseDtl_batch_no = @batch, dispenseDtl_expiry_dt = @expiry," &
                          " dispenseDtl_barcode = @barcode, dispenseDtl_update_by = @staff" & LINE_KEY,
                          "@status", pdrvDetail("dispenseDtl_status"), "@qty", pdrvDetail("dispenseDtl_dispense_qty"), "@batch", pdrvDetail("dispenseDtl_batch_no"),
                          "@expiry", pdrvDetail("dispenseDtl_expiry_dt"), "@barcode", pdrvDetail("dispenseDtl_barcode"), "@staff", psStaff,
                          "@disp", pdrvDetail("dispense_id"), "@no", pdrvDetail("dispense_no"), "@herb", pdrvDetail("herb_id"))
    End Function

    ''' <summary>Takes the line's quantity out of the herb's stock.</summary>
    Public Function dispense_updateHerbStk(ByVal pdrvDetail As DataRowView, ByVal pdtItemList As DataTable) As MySqlCommand
        ' The subtraction happens in the database, on the herb's current stock. For example, stock
        ' 100 and a line quantity of 30 leave 70. This statement sets no lower limit;
        ' dispense_chkHerbStk is the read that shows a shortfall.
        Return newCommand("UPDATE herb SET herb_stock = herb_stock - @qty WHERE herb_id = @herb", "@qty", lineQty(pdrvDetail), "@herb", pdrvDetail("herb_id"))
    End Function

    ''' <summary>Gives the line's quantity back to the herb's stock.</summary>
    Public Function dispense_recoverHerbStk(ByVal pdrvDetail As DataRowView) As MySqlCommand
        ' lineQty must see the same row values that the deduction saw for this to give back
        ' exactly that amount. If the dispensed quantity has already been set back to 0, the
        ' prescribed quantity is added back instead.
        Return newCommand("UPDATE herb SET herb_stock = herb_stock + @qty WHERE herb_id = @herb", "@qty", lineQty(pdrvDetail), "@herb", pdrvDetail("herb_id"))
    End Function

    ''' <summary>Stores a line that the screen has reset: its status and quantity, no batch, expiry or barcode.</summary>
    Public Function dispense_resetHerbDB(ByVal pdrvDetail As DataRowView, ByVal psStaff As String) As MySqlCommand
        ' The batch and expiry become NULL, but the barcode becomes an empty string; the quantity
        ' and status come from the row.
        Return newCommand("UPDATE dispense_detail SET dispenseDtl_status = @status, dispenseDtl_dispense_qty = @qty, dispenseDtl_batch_no = NULL, dispenseDtl_expiry_dt = NULL," &
                          " dispenseDtl_barcode = '', dispenseDtl_update_by = @staff" & LINE_KEY,
                          "@status", pdrvDetail("dispenseDtl_status"), "@qty", pdrvDetail("dispenseDtl_dispense_qty"), "@staff", psStaff,
                          "@disp", pdrvDetail("dispense_id"), "@no", pdrvDetail("dispense_no"), "@herb", pdrvDetail("herb_id"))
    End Function

    ''' <summary>
    ''' One history row for a scanned code: the herb's id, batch, expiry, weight and ratio are taken
    ''' from the code's fields at the positions that the barcode layout gives.
    ''' </summary>
    Public Function dispense_insertDipsHist(ByVal psPatID As String, ByVal psRegID As String, ByVal psDispID As String, ByVal psDispNo As String, ByVal psHerbID As String, ByVal psBarcode As String,
                                            ByVal palFields As ArrayList, ByVal psStaff As String, ByVal pdtBarcode As DataTable) As MySqlCommand
        ' Maps a layout name to a field of the scanned code through pdtBarcode, whose dynBar_val
        ' gives that field's position in palFields.
        Dim field = Function(psName As String) As String
                        ' Select returns an empty array when no layout row has this name, and then
                        ' (0) throws. CInt throws when dynBar_val is not a number. For example,
                        ' dynBar_val "3" for batch_no picks palFields(3).
                        Dim iPos As Integer = CInt(pdtBarcode.Select("dynBar_name = '" & psName & "'")(0)("dynBar_val"))
                        ' A missing field list or a position past its end gives "" instead of
                        ' throwing; a present field is trimmed.
                        Return If(palFields IsNot Nothing AndAlso iPos < palFields.Count, CStr(palFields(iPos)).Trim, "")
                    End Function
        ' Writes one history row per scanned code. All five taken fields are passed as text, so
        ' the database converts the expiry, weight and ratio to their column types.
        Return newCommand("INSERT INTO dispense_history (pat_id, reg_id, dispense_id, dispense_no, herb_id, dispHist_barCode, dispHist_item_id, dispHist_batch_no, dispHist_expiry_dt, dispHist_weight, dispHist_ratio, dispHist_staff)" &
                          " VALUES (@pat, @reg, @disp, @no, @herb, @barcode, @item, @batch, @expiry, @weight, @ratio, @staff)",
                          "@pat", psPatID, "@reg", psRegID, "@disp", psDispID, "@no", psDispNo, "@herb", psHerbID, "@barcode", psBarcode,
                          "@item", field("item_id"), "@batch", field("batch_no"), "@expiry", field("expiry_date"), "@weight", field("weight"), "@ratio", field("ratio"), "@staff", psStaff)
    End Function

    Public Function dispense_updateDispenseList(ByVal psStaff As String, ByVal psStaffID As String, ByVal psStaffTC As String, ByVal psStaffSC As String, ByVal psStaffEN As String,
                                                ByVal psDispID As String, ByVal psDispNo As String, ByVal piStatus As Integer) As MySqlCommand
        ' @staff fills both dispense_staff and dispense_update_by. dispense_dt takes the
        ' database's NOW(), not the client's clock.
        Return newCommand("UPDATE dispense SET regStatus_id = @status, dispense_staff = @staff, dispense_staff_id = @staffID, dispense_staff_tc = @staffTC, dispense_staff_sc = @staffSC," &
                          " dispense_staff_en = @staffEN, dispense_dt = NOW(), dispense_update_by = @staff WHERE dispense_id = @disp AND dispense_no = @no",
                          "@status", piStatus, "@staff", psStaff, "@staffID", psStaffID, "@staffTC", psStaffTC, "@staffSC", psStaffSC, "@staffEN", psStaffEN, "@disp", psDispID, "@no", psDispNo)
    End Function

    Public Function dispense_updateDispenseListForGetMed(ByVal psStaff As String, ByVal psDispID As String, ByVal psDispNo As String, ByVal piStatus As Integer) As MySqlCommand
        ' For the get-medicine flow: only the status and the updater change, and dispense_dt and
        ' the staff names stay as they were.
        Return newCommand("UPDATE dispense SET regStatus_id = @status, dispense_update_by = @staff WHERE dispense_id = @disp AND dispense_no = @no",
                          "@status", piStatus, "@staff", psStaff, "@disp", psDispID, "@no", psDispNo)
    End Function

    Public Function dispense_updateDispenseByRegID(ByVal psRegID As String, ByVal piStatus As Integer, ByVal psStaff As String) As MySqlCommand
        ' Sets the status of every dispense of the registration at once.
        Return newCommand("UPDATE dispense SET regStatus_id = @status, dispense_update_by = @staff WHERE reg_id = @reg", "@status", piStatus, "@staff", psStaff, "@reg", psRegID)
    End Function

    Public Function dispense_updateRegStatus(ByVal psRegID As String, ByVal piStatus As Integer, ByVal psStaff As String) As MySqlCommand
        ' reg_update_dt takes the database server's time.
        Return newCommand("UPDATE registration SET regStatus_id = @status, reg_update_by = @staff, reg_update_dt = NOW() WHERE reg_id = @reg", "@status", piStatus, "@staff", psStaff, "@reg", psRegID)
    End Function

    Public Function updateStatus(ByVal psRegID As String, ByVal piStatus As Integer, ByVal psStaff As String) As MySqlCommand
        ' Returns the same command as dispense_updateRegStatus.
        Return dispense_updateRegStatus(psRegID, piStatus, psStaff)
    End Function

    Public Function insertTmpStatus(ByVal psRegID As String, ByVal piTmpStatus As Integer) As MySqlCommand
        ' Appends a row each call; readTmpStatus reads these rows back.
        Return newCommand("INSERT INTO tmp_status (reg_id, regStatus_id) VALUES (@reg, @status)", "@reg", psRegID, "@status", piTmpStatus)
    End Function

    ''' <summary>Sets a column of the registration's dispenses; the column's name goes into the text.</summary>
    Public Function dispense_updateDispDB(ByVal psColumn As String, ByVal psVal As String, ByVal pbString As Boolean, ByVal psRegID As String, ByVal psStaff As String) As MySqlCommand
        ' A column name cannot be a parameter, so it is spliced in backquotes. With pbString
        ' False, CDec converts psVal by the current culture and throws on text that is not a
        ' number, before any command exists. For example, "12.5" becomes 12.5D.
        Return newCommand("UPDATE dispense SET `" & psColumn & "` = @val, dispense_update_by = @staff WHERE reg_id = @reg",
                          "@val", If(pbString, CObj(psVal), CDec(psVal)), "@staff", psStaff, "@reg", psRegID)
    End Function

    Public Function ucRegistration_updateOrder(ByVal psRegID As String, ByVal psColumn As String, ByVal piOrder As Integer) As MySqlCommand
        ' As in dispense_updateDispDB, the column name is spliced into the text and only the order
        ' and the key are parameters.
        Return newCommand("UPDATE registration SET `" & psColumn & "` = @order WHERE reg_id = @reg", "@order", piOrder, "@reg", psRegID)
    End Function

    Public Function dispense_voidDispList(ByVal psRegID As String, ByVal psStaffTC As String, ByVal psStaffSC As String, ByVal psStaffEN As String, ByVal piStatus As Integer, ByVal psReason As String) As MySqlCommand
        ' Voids every dispense of the registration, recording the reason and the staff name in
        ' three languages; no update_by column is set here.
        Return newCommand("UPDATE dispense SET regStatus_id = @status, dispense_void_reason = @reason, dispense_void_by_tc = @staffTC, dispense_void_by_sc = @staffSC, dispense_void_by_en = @staffEN WHERE reg_id = @reg",
                          "@status", piStatus, "@reason", psReason, "@staffTC", psStaffTC, "@staffSC", psStaffSC, "@staffEN", psStaffEN, "@reg", psRegID)
    End Function

    Public Function dispense_voidDispDetail(ByVal psDispID As String, ByVal psDispNo As String, ByVal psStaff As String) As MySqlCommand
        ' Only the dispense key is matched, so every line of the dispense is marked void, whatever
        ' its herb.
        Return newCommand("UPDATE dispense_detail SET dispenseDtl_void = 1, dispenseDtl_void_by = @staff WHERE dispense_id = @disp AND dispense_no = @no", "@staff", psStaff, "@disp", psDispID, "@no", psDispNo)
    End Function

#End Region

    ''' <summary>The patients' names, decrypted by the database when a key is given.</summary>
    Private Function patNames(ByVal psEncryptKey As String) As String
        ' Without a key, the stored columns are returned as they are, so encrypted names stay
        ' encrypted.
        If psEncryptKey = "" Then Return "p.pat_chi_name, p.pat_eng_name"
        ' The database does the decryption: FROM_BASE64, then AES_DECRYPT with @key, then CONVERT
        ' to utf8mb4. This reverses the same stored form that clsOther.AES_Decrypt reads on the
        ' client. The aliases match the plain columns, so the bindings work either way; a key that
        ' does not decrypt makes AES_DECRYPT return NULL.
        Return "CONVERT(AES_DECRYPT(FROM_BASE64(p.pat_chi_name), @key) USING utf8mb4) AS pat_chi_name, CONVERT(AES_DECRYPT(FROM_BASE64(p.pat_eng_name), @key) USING utf8mb4) AS pat_eng_name"
    End Function

    ''' <summary>A line's dispensed quantity, or its prescribed one while that is 0.</summary>
    Private Function lineQty(ByVal pdrvDetail As DataRowView) As Double
        ' For example, dispensed 0 and prescribed 12.5 give 12.5, while dispensed 10 gives 10.
        ' CDbl throws on a DBNull cell.
        Return If(CDbl(pdrvDetail("dispenseDtl_dispense_qty")) = 0, CDbl(pdrvDetail("dispenseDtl_pres_qty")), CDbl(pdrvDetail("dispenseDtl_dispense_qty")))
    End Function

    Private Shared Function statusLanguage() As String
        ' sConfigValue reads the Config file again on each call; only the connection string is
        ' kept by clsDB.
        Dim sLanguage As String = DLL_Connection.clsDB.sConfigValue("Language")
        ' Any value other than sc or en, including "" for a missing setting, falls back to tc.
        Return If(sLanguage = "sc" OrElse sLanguage = "en", sLanguage, "tc")
    End Function

    ''' <summary>A command with its text and parameters, given as name, value, name, value...</summary>
    Private Function newCommand(ByVal psSQL As String, ByVal ParamArray paNameValue() As Object) As MySqlCommand
        ' The command has no connection yet; clsDB.getCommand gives it the connection and
        ' transaction when it runs.
        Dim oCommand As New MySqlCommand(psSQL)
        ' The values come in pairs, so the loop steps by 2. With an odd count, i + 1 runs past the
        ' array's end and throws.
        For i As Integer = 0 To paNameValue.Length - 1 Step 2
            ' Each name must include its "@" exactly as the SQL text uses it; AddWithValue infers
            ' the parameter's type from the value.
            oCommand.Parameters.AddWithValue(CStr(paNameValue(i)), paNameValue(i + 1))
        Next
        Return oCommand
    End Function

End Class

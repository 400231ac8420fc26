''' <summary>Grid layouts, and the decryption of the patients' names.</summary>
Public Class GridTests

    ''' <summary>Each column as header:property:width, a hidden one as (property).</summary>
    Public Shared Function Layout(ByVal pAdd As Action(Of DataGridView)) As String
        ' The grid is never shown or bound. Only the columns that the passed method adds are read,
        ' in their collection order.
        Dim grd As New DataGridView
        pAdd(grd)
        ' A visible column gives header, bound property and width, and a hidden one gives only its
        ' property in brackets, so one string fixes order, visibility and size. An empty header
        ' yields a leading colon, as in the unit columns.
        Return String.Join("|", grd.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) If(c.Visible, c.HeaderText & ":" & c.DataPropertyName & ":" & c.Width, "(" & c.DataPropertyName & ")")))
    End Function

    ''' <summary>Binds the grid to the view and gives the first row's shown cells, as the screen would show them.</summary>
    Public Shared Function Shown(ByVal pAdd As Action(Of DataGridView), ByVal pdv As DataView) As String()
        ' A BindingContext is set by hand because the grid sits on no form; without one, setting
        ' DataSource would build no rows to read.
        Dim grd As New DataGridView With {.BindingContext = New BindingContext}
        pAdd(grd)
        ' Every column, hidden ones too, must name a column of the view's table, so a field
        ' renamed in a query or a grid method fails here rather than showing an empty cell.
        Assert.All(grd.Columns.Cast(Of DataGridViewColumn)(), Sub(c) Assert.Contains(c.DataPropertyName, pdv.Table.Columns.Cast(Of DataColumn)().Select(Function(d) d.ColumnName)))
        grd.DataSource = pdv
        ' FormattedValue applies each column's format, so the strings match the screen: a stored 6
        ' reads "6.0". Row 0 requires the view to hold at least one row.
        Return grd.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Select(Function(c) CStr(grd.Rows(0).Cells(c.Index).FormattedValue)).ToArray()
    End Function

    <Fact> Public Sub EachLayout_GivesItsColumnsInOrder()
        Dim v As New Visit
        ' The expected strings fix each layout for one language: traditional Chinese headers under
        ' "tc", simplified under "sc" and English under "en".
        Assert.Equal("狀態:regStatus_name:60|病人編號:pat_id:115|處方編號:pres_id:185|配藥號:dispense_no:55|中文姓名:pat_chi_name:185|(pat_eng_name)|醫師姓名:consult_cmp_name:120|(reg_id)|(dispense_id)|(consult_id)|(reg_disp_order)|(location_name)",
                     Layout(AddressOf v.Dispenser("tc").addDispCloumns))
        ' With the second Dispenser argument 1, the location column ends the layout visible at
        ' width 185, where the default left it hidden.
        Assert.EndsWith("|Dispensing Location:location_name:185", Layout(AddressOf v.Dispenser("en", 1).addDispCloumns))
        Assert.Equal("(regStatus_id)|状态:regStatus_name:80|诊症编号:consult_id:125|病人编号:pat_id:125|中文姓名:pat_chi_name:185|(pat_eng_name)|医师姓名:consult_cmp_name:120|(reg_id)",
                     Layout(AddressOf v.Dispenser("sc").addGetMedpCloumns))
        ' Only the combined id and the status show; the raw id, number and status id stay hidden.
        Assert.Equal("(dispense_id)|(dispense_no)|Dispense ID:dispense_id_long:100|(regStatus_id)|Status:regStatus_name:80",
                     Layout(AddressOf v.Dispenser("en").addGetMedDispenseColumns))
        Assert.Equal("狀態:dispenseDtl_status:80|編號:herb_id:80|名稱:dispenseDtl_name:185|品牌:dispenseDtl_brand:75|類:dispense_combo:55|數量:dispenseDtl_pres_qty:80|:dispenseDtl_unit:75|(dispenseDtl_batch_no)|(dispenseDtl_expiry_dt)|備註:dispenseDtl_remark:80|(dispense_id)|(dispense_no)|(herb_id)|(dispenseDtl_combo)|(dispenseDtl_dispense_qty)|(dispenseDtl_barcode)|(dispHist_barCode)",
                     Layout(AddressOf v.Dispenser("tc").addDispDetailColumns))
        ' The hand-dispense layout adds a per-time quantity and a second unit column whose header
        ' is a single space.
        Assert.Equal("Status:dispenseDtl_status:80|Item ID:herb_id:80|Item Name:dispenseDtl_name:185|Brand:dispenseDtl_brand:75|Type:dispense_combo:55|Qty./Time:dispenseDtl_each_pres_qty:80|:dispenseDtl_unit:75|Total Qty.:dispenseDtl_pres_qty:80| :dispenseDtl_unit:75|(dispenseDtl_batch_no)|(dispenseDtl_expiry_dt)|Remark:dispenseDtl_remark:100|(dispense_id)|(dispense_no)|(herb_id)|(dispenseDtl_combo)|(dispenseDtl_dispense_qty)|(dispenseDtl_barcode)|(dispHist_barCode)",
                     Layout(AddressOf v.Dispenser("en").addHandDispDetailColumns))
    End Sub

    <Fact> Public Sub QuantityColumns_ShowOneDecimal_AlignedRight()
        Dim v As New Visit
        Dim d = v.Dispenser("sc")
        ' The first line shows status, herb, name, two empty cells, per-time 2 and total 6 with
        ' one decimal and their units, then an empty remark.
        Assert.Equal({"未調配", v.HerbA, "黃芪", "", "", "2.0", "g", "6.0", "g", ""}, Shown(AddressOf d.addHandDispDetailColumns, d.readHandDispenseDetail(v.DispID, "1", "0")))
        Dim grd As New DataGridView
        d.addDispDetailColumns(grd)
        ' Column 5, the quantity, is right-aligned, while column 4, the type, stays left.
        Assert.Equal(DataGridViewContentAlignment.MiddleRight, grd.Columns(5).DefaultCellStyle.Alignment)
        Assert.Equal(DataGridViewContentAlignment.MiddleLeft, grd.Columns(4).DefaultCellStyle.Alignment)
    End Sub

    <Fact> Public Sub AES_Decrypt_ReadsWhatMariaDBEncrypted_AndThrowsOnAWrongKeyOrText()
        Dim o As New DLL_Others.clsOther
        For Each sName As String In {"陳大文", "Chan Tai Man", "A"}
            Dim sCipher As String = Value("SELECT TO_BASE64(AES_ENCRYPT(@p0, 'a key longer than sixteen bytes'))", sName)
            Assert.Equal(sName, o.AES_Decrypt(sCipher, "a key longer than sixteen bytes"))
            Assert.ThrowsAny(Of Exception)(Function() o.AES_Decrypt(sCipher, "another key"))
        Next
        Assert.ThrowsAny(Of Exception)(Function() o.AES_Decrypt("陳大文", KEY))
        Assert.ThrowsAny(Of Exception)(Function() o.AES_Decrypt("QUJD", KEY))
    End Sub

End Class

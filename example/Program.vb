''' <summary>
''' Does the clinic program's part of a dispense through clsDispense:
''' Example lang guard dbType getMed regID patID dispenseID dispenseNo code [code ...]
''' Each code is checked as the dispensing screen checks a scan and marks its line; once every line
''' is done the dispense is completed. A message box that the library shows is answered No.
''' </summary>
Module Program

    ''' <summary>
    ''' Needs at least eight arguments, or args(7) throws. args(1) to args(3) must be whole numbers
    ''' for CInt.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim oDisp As New DLL_Dispense.clsDispense(args(0), CInt(args(1)), CInt(args(2)), CInt(args(3)))
        oDisp.RegID = args(4)
        oDisp.PatID = args(5)
        oDisp.DispenseID = args(6)
        oDisp.DispenseNo = args(7)
        ' The completed status as the library's language writes it: sc and en have their own, and
        ' anything else gets the tc one. Step 620 compares lines against it.
        Dim sDone As String = If(args(0) = "sc", "已调配", If(args(0) = "en", "Completed", "已調配"))
        ' A WinForms timer ticks only while a message loop runs, and a modal dialog runs its own
        ' loop, so ticks arrive while the library waits for an answer.
        Dim oTimer As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler oTimer.Tick, Sub()
                                    ' ToList copies the modal forms first, because answering one
                                    ' closes it and changes Application.OpenForms during the loop.
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                        Console.WriteLine("  message box: " & f.Text & ", answered No")
                                        f.DialogResult = DialogResult.No
                                    Next
                                End Sub

        Console.WriteLine("Registration status: " & oDisp.GetPatientRegStatus(oDisp.RegID, oDisp.DispenseID, oDisp.DispenseNo))
        Dim grdDetail As New DataGridView
        ' The columns are added before DataSource is set; addColumn turns off AutoGenerateColumns,
        ' so only these columns appear.
        oDisp.addDispDetailColumns(grdDetail)
        ' "0" is none of "1", "Y" or "True", so the lines are named in Chinese.
        Dim dvDetail As DataView = oDisp.readDispenseDetail(oDisp.DispenseID, oDisp.DispenseNo, "0")
        grdDetail.DataSource = dvDetail
        ' The barcode layout is read once and then used for every check and for the final store.
        Dim dtBarcode As DataTable = New DLL_Connection.clsDB("SELECT * FROM dynamic_barcode").DataTable

        For Each sCode As String In args.Skip(8)
            Console.WriteLine("Code " & sCode)
            ' Reset for each code, so that step 615 never takes an earlier code's weight.
            oDisp.Weight = 0
            If Not oDisp.validateTheCode(sCode, 1, dtBarcode) Then
                Console.WriteLine("  skipped: the code does not fit any barcode form")
                Continue For
            End If
            ' A one-dimensional code is looked up by its own value; a two-dimensional one by the
            ' herb id parsed from it.
            Dim dvHerb As DataView = If(oDisp.Is1DCode, oDisp.readHerbInfo(), oDisp.readHerbInfo(oDisp.HerbID))
            If Not oDisp.isValidInputHerb(dvHerb, grdDetail) Then
                Console.WriteLine("  skipped: no herb of this dispense has this code")
                Continue For
            End If
            If Not oDisp.isValidBatch() Then
                Console.WriteLine("  skipped: the batch has expired")
                Continue For
            End If
            ' adBound(0) is the lowest quantity accepted and adBound(1) the highest.
            Dim adBound() As Double = oDisp.calDispBound(dvDetail, dvHerb)
            ' The first line of this dispense whose herb_id matches the scanned herb.
            Dim drLine As DataRow = dvDetail.Table.Select("herb_id = '" & dvHerb(0)("herb_id").ToString & "'")(0)
            ' Without a balance the code's weight is taken as weighed, else the prescribed quantity.
            Dim dQty As Double = If(oDisp.Weight > 0, oDisp.Weight, CDbl(drLine("dispenseDtl_pres_qty")))
            ' For example, bounds 9.5 to 10.5 accept 10 and skip 11.
            If dQty < adBound(0) OrElse dQty > adBound(1) Then
                Console.WriteLine("  skipped: " & dQty & " lies outside " & adBound(0) & " to " & adBound(1))
                Continue For
            End If
            ' The line is marked as the screen marks a scan. For example, two scans of codes A and
            ' B leave dispHist_barCode as "A;B;".
            drLine("dispenseDtl_status") = sDone
            drLine("dispenseDtl_dispense_qty") = dQty
            drLine("dispenseDtl_batch_no") = oDisp.BatchNo
            drLine("dispenseDtl_expiry_dt") = oDisp.ExpiryDt
            drLine("dispenseDtl_barcode") = oDisp.Barcode
            drLine("dispHist_barCode") &= oDisp.Barcode & ";"
            Console.WriteLine("  " & drLine("dispenseDtl_name").ToString & ": " & oDisp.getDispQtyValue(dQty) & " g of batch " & oDisp.BatchNo & ", expiry " & oDisp.ExpiryDt.ToString("yyyy-MM-dd"))
        Next

        ' Nothing is written unless every line is complete, so a partial run leaves the database
        ' unchanged.
        If Not oDisp.isCompleteAllDispDetail(dvDetail) Then
            Console.WriteLine("Not every line is dispensed; nothing is stored.")
            Return
        End If
        ' Stores the lines under staff "example" with id "0", giving the staff name in the three
        ' languages and the barcode layout read above.
        Console.WriteLine("Completed: " & oDisp.updateHerbDetail(dvDetail, "example", "0", "示例", "示例", "Example", Nothing, dtBarcode))
        ' Read again after storing, to show the statuses that the completed dispense left.
        Console.WriteLine("Dispense status: " & oDisp.GetPatientRegStatus_Disp(oDisp.DispenseID, oDisp.DispenseNo))
        Console.WriteLine("Registration status: " & oDisp.GetPatientRegStatus(oDisp.RegID))
    End Sub

End Module

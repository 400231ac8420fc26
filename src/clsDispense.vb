' Drives the dispensing of prescription items for a registration. It builds localized grid
' columns, parses typed or scanned codes into herb, batch, expiry, weight and ratio, checks listed
' herbs, expiry, weighing bounds and stock, and writes detail, stock, history and status rows.
' Callers set the context properties (PatID, RegID, DispenseID, DispenseNo) and call
' validateTheCode before readHerbInfo, isValidBatch and updateHerbDetail, because those read the
' fields it fills. The shared dbDisp is replaced by most read methods, and the transactional
' writers run on whichever instance it holds at that moment; overloads that take a clsDB let a
' caller keep several writes on one connection. msLang ("tc", "sc" or "en") selects every label,
' and the status texts written to rows follow it.
Imports System.Globalization
Imports System.Windows.Forms
Imports GS1Parser

Public Class clsDispense

    ''' <summary>
    ''' Helper instances used throughout: errLog records caught exceptions, clsOther adds grid
    ''' columns and decrypts patient names, and clsSQL builds the SQL statements that the clsDB
    ''' instances run.
    ''' </summary>
    Dim clsErrorLog As New DLL_Error_Log.clsErrorLog
    Dim clsOther As New DLL_Others.clsOther
    Dim clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Holds the constructor's integer database type as text. The checks compare it with 0, so a
    ''' value of 0 takes the decryption-in-code path in readDispenseList and readPatInfo and sets
    ''' the location column flag in addDispCloumns.
    ''' </summary>
    Dim sDBType As String
    ''' <summary>
    ''' A nonzero value switches the finished status written on completion from 9 to 11 in
    ''' updateDispDB and updateHerbDetail.
    ''' </summary>
    Dim getMed As Integer
    ''' <summary>
    ''' These hold the context of the dispense being worked on. updateHerbDetail writes history and
    ''' status rows with them, so the caller sets them through the properties before completing a
    ''' dispense.
    ''' </summary>
    Dim sPatID As String
    Dim sRegID As String
    Dim sStaffID As String
    Dim sConsultID As String
    Dim sDispenseID As String
    Dim sPresID As String
    Dim sDispenseNo As String
    ''' <summary>
    ''' Filled in the constructor from the packing_machine_installed setting by isPackSet.
    ''' </summary>
    Dim bPackMachine As Boolean
    ''' <summary>
    ''' bBalanceSet and sComPort are always set together by setBalance; sComPort is "-1" when no
    ''' balance port is configured.
    ''' </summary>
    Dim bBalanceSet As Boolean
    Dim sComPort As String
    Dim sNotice As String
    Dim bIsDispense As Boolean
    ''' <summary>
    ''' validateTheCode sets this True for a code read as a plain 1D barcode. Such a code carries no
    ''' expiry, so isValidBatch skips its check.
    ''' </summary>
    Dim bIs1DCode As Boolean
    Dim bIsGs1Code As Boolean
    ''' <summary>
    ''' True when the current herb came from a scan. When False, isValidInputHerb fills sCode from
    ''' the herb's stored barcode.
    ''' </summary>
    Dim bIsUseScanner As Boolean
    Dim bIsCompleteAll As Boolean = False
    ''' <summary>
    ''' sHerbID, sCode, sBatchNo, dtExpiryDt, dWeight and dRatio hold the fields of the last code
    ''' given to validateTheCode. A rejected code can leave some of them changed, because the
    ''' branches assign fields before every check has passed.
    ''' </summary>
    Dim sHerbID As String = ""
    Dim sCode As String = ""
    Dim sBatchNo As String = ""
    ''' <summary>
    ''' Keeps its previous value when a delimited code's expiry does not match expiry_date_format,
    ''' since that branch only assigns after a successful parse.
    ''' </summary>
    Dim dtExpiryDt As Date
    Dim dWeight As Double
    Dim dRatio As Double

    ''' <summary>
    ''' Cache for the packing-machine setting row; isPackSet queries the database only while it is
    ''' Nothing.
    ''' </summary>
    Dim dtGenSet As DataTable
    ''' <summary>
    ''' These settings are read as field initialisers, before the constructor body runs.
    ''' readGenSetVal returns -1 for a missing or unreadable setting, and calDispBound then works
    ''' with that value. disgram is the quantity threshold, the two unit flags choose a percentage
    ''' (0) or an absolute tolerance, and the two increases give the tolerance size.
    ''' </summary>
    Dim disgram As Double = CDbl(readGenSetVal("dispense_threshold"))
    Dim trueunit As Double = CDbl(readGenSetVal("dispense_less_thre_method"))
    Dim falseunit As Double = CDbl(readGenSetVal("dispense_large_thre_method"))
    Dim trueincrease As Double = CDbl(readGenSetVal("dispense_true_increase"))
    Dim falseincrease As Double = CDbl(readGenSetVal("dispense_false_increase"))
    ''' <summary>
    ''' When True, validateTheCode rejects a delimited code whose item id differs from the herb
    ''' already held in sHerbID.
    ''' </summary>
    Dim bMixPatch As Boolean = False
    ''' <summary>
    ''' Its initialiser runs after the settings above, so it replaces the instances readGenSetVal
    ''' created for them. Later, isPackSet, readGenSetVal and most read methods assign a new
    ''' instance to it again.
    ''' </summary>
    Dim dbDisp As New DLL_Connection.clsDB
    Dim msLang As String = "tc"
    Dim msItemEngName As String
    Dim miGuard As Integer = 0
    Dim miBalance As String = "沒有使用"
    ''' <summary>
    ''' Dynamic-barcode layout: rows keyed by dynBar_name (delimiter, length, item_id, batch_no,
    ''' expiry_date, expiry_date_format, weight, ratio), each with its value in dynBar_val.
    ''' validateTheCode and updateHerbDetail set it, and it must be set before getDynBarValue or
    ''' get2DBarCodeInsertData runs.
    ''' </summary>
    Dim dtBarcode As DataTable = Nothing

    ''' <summary>
    ''' piDBType is stored as text in sDBType and piGetMed picks the finished status. isPackSet runs
    ''' after every field initialiser, sets PackMachine itself and also returns the value assigned
    ''' to bPackMachine here.
    ''' </summary>
    Sub New(ByVal msLang As String, ByVal piGuard As Integer, Optional ByVal piDBType As Integer = 0, Optional ByVal piGetMed As Integer = 0)
        Me.msLang = msLang
        miGuard = piGuard
        Me.sDBType = piDBType
        Me.getMed = piGetMed
        bPackMachine = isPackSet()
    End Sub

    ''' <summary>
    ''' Returns the registration's status name in msLang. When the traditional-Chinese name is the
    ''' in-progress dispensing text (checked on the tc column whatever msLang is) and both dispense
    ''' keys are given, a dispense row with regStatus_id 7 makes it return the plain dispense label
    ''' instead.
    ''' </summary>
    Public Function GetPatientRegStatus(ByVal sRegNo As String, Optional ByVal psDispID As String = "", Optional ByVal psDispNo As String = "") As String
        Try
            ' Quotes in the id are doubled before the value goes into the SQL text, so an
            ' apostrophe stays part of the value.
            Dim dtLookUpRegStat As DataTable = New DLL_Connection.clsDB("select *  from tcma.reg_status rs , registration r where r.regStatus_id = rs.regStatus_id and r. reg_id = '" & Replace(sRegNo, "'", "''") & "'").DataTable
            Dim dtDispStatus As DataTable

            ' Rows(0) throws when no registration matches, and the Catch turns that into an empty
            ' string.
            If dtLookUpRegStat.Rows(0)("regStatus_name_tc").Equals("配藥中") Then
                If psDispID <> "" AndAlso psDispNo <> "" Then
                    dtDispStatus = New DLL_Connection.clsDB("select * from tcma.dispense where dispense_id= '" & Replace(psDispID, "'", "''") & "' and dispense_no = '" & Replace(psDispNo, "'", "''") & "'").DataTable
                    ' Only the matched dispense row is checked; a different status, or blank keys,
                    ' falls through to the registration's own status name.
                    If dtDispStatus.Select("regStatus_id = 7").Length > 0 Then
                        Select Case msLang
                            Case "tc"
                                Return "配藥"
                            Case "sc"
                                Return "配药"
                            Case "en"
                                Return "Dispense"
                            Case Else
                                Return "配藥"
                        End Select

                    End If
                End If

            End If
            Select Case msLang
                Case "tc"
                    Return dtLookUpRegStat.Rows(0)("regStatus_name_tc")
                Case "sc"
                    Return dtLookUpRegStat.Rows(0)("regStatus_name_sc")
                Case "en"
                    Return dtLookUpRegStat.Rows(0)("regStatus_name_en")
                Case Else
                    Return dtLookUpRegStat.Rows(0)("regStatus_name_tc")
            End Select

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same lookup keyed on a single dispense row instead of the registration, so the status
    ''' returned belongs to that dispense. No matching row, or any other failure, returns an empty
    ''' string.
    ''' </summary>
    Public Function GetPatientRegStatus_Disp(ByVal sDispID As String, ByVal sDispNo As String) As String
        Try
            Dim dtLookUpRegStat As DataTable = New DLL_Connection.clsDB("select *  from tcma.reg_status rs , dispense d where d.regStatus_id = rs.regStatus_id and d.dispense_id = '" & Replace(sDispID, "'", "''") & "' and d.dispense_no = '" & Replace(sDispNo, "'", "''") & "'").DataTable
            Select Case msLang
                Case "tc"
                    Return dtLookUpRegStat.Rows(0)("regStatus_name_tc")
                Case "sc"
                    Return dtLookUpRegStat.Rows(0)("regStatus_name_sc")
                Case "en"
                    Return dtLookUpRegStat.Rows(0)("regStatus_name_en")
                Case Else
                    Return dtLookUpRegStat.Rows(0)("regStatus_name_tc")
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Adds the dispense-list columns in msLang. Each call passes a header, the data column name
    ''' and a width; the data names must match the list query's columns. The zero-width entries keep
    ''' the keys reg_id, dispense_id, consult_id and reg_disp_order in the grid without a header.
    ''' </summary>
    Public Sub addDispCloumns(ByVal pgrdDispense As DataGridView)
        Try
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdDispense, "狀態", "regStatus_name", 60)
                    clsOther.addColumn(pgrdDispense, "病人編號", "pat_id", 115)
                    clsOther.addColumn(pgrdDispense, "處方編號", "pres_id", 185)
                    clsOther.addColumn(pgrdDispense, "配藥號", "dispense_no", 55)
                    clsOther.addColumn(pgrdDispense, "中文姓名", "pat_chi_name", 185)
                    clsOther.addColumn(pgrdDispense, "英文姓名", "pat_eng_name", 215, , False)
                    clsOther.addColumn(pgrdDispense, "醫師姓名", "consult_cmp_name", 120)
                    clsOther.addColumn(pgrdDispense, "", "reg_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "consult_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "reg_disp_order", 0, , False, , 1)
                    ' The location column's flag argument is False when sDBType is 0 and True
                    ' otherwise.
                    clsOther.addColumn(pgrdDispense, "配藥地點", "location_name", 185, , IIf(sDBType = 0, False, True))
                Case "sc"
                    clsOther.addColumn(pgrdDispense, "状态", "regStatus_name", 80)
                    clsOther.addColumn(pgrdDispense, "病人编号", "pat_id", 125)
                    clsOther.addColumn(pgrdDispense, "处方编号", "pres_id", 135)
                    clsOther.addColumn(pgrdDispense, "配药号", "dispense_no", 75)
                    clsOther.addColumn(pgrdDispense, "中文姓名", "pat_chi_name", 185)
                    clsOther.addColumn(pgrdDispense, "英文姓名", "pat_eng_name", 215, , False)
                    clsOther.addColumn(pgrdDispense, "医师姓名", "consult_cmp_name", 120)
                    clsOther.addColumn(pgrdDispense, "", "reg_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "consult_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "reg_disp_order", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "配药地点", "location_name", 185, , IIf(sDBType = 0, False, True))
                Case "en"
                    clsOther.addColumn(pgrdDispense, "Status", "regStatus_name", 80)
                    clsOther.addColumn(pgrdDispense, "Patient ID", "pat_id", 125)
                    clsOther.addColumn(pgrdDispense, "Prescription ID", "pres_id", 135)
                    clsOther.addColumn(pgrdDispense, "Pack", "dispense_no", 75)
                    ' The English layout passes False for the Chinese-name column instead of the
                    ' English one, the reverse of the tc and sc layouts.
                    clsOther.addColumn(pgrdDispense, "Patient Name", "pat_chi_name", 185, , False)
                    clsOther.addColumn(pgrdDispense, "Patient Name", "pat_eng_name", 215)
                    clsOther.addColumn(pgrdDispense, "CMP", "consult_cmp_name", 120)
                    clsOther.addColumn(pgrdDispense, "", "reg_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "consult_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "reg_disp_order", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "Dispensing Location", "location_name", 185, , IIf(sDBType = 0, False, True))
            End Select
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Columns for the get-medicine list. regStatus_id is kept as a zero-width column ahead of the
    ''' visible status name, so the numeric status travels with each row.
    ''' </summary>
    Public Sub addGetMedpCloumns(ByVal pgrdDispense As DataGridView)
        Try
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdDispense, "", "regStatus_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "狀態", "regStatus_name", 80)
                    clsOther.addColumn(pgrdDispense, "診症編號", "consult_id", 125)
                    clsOther.addColumn(pgrdDispense, "病人編號", "pat_id", 125)
                    clsOther.addColumn(pgrdDispense, "中文姓名", "pat_chi_name", 185)
                    clsOther.addColumn(pgrdDispense, "英文姓名", "pat_eng_name", 215, , False)
                    clsOther.addColumn(pgrdDispense, "醫師姓名", "consult_cmp_name", 120)
                    clsOther.addColumn(pgrdDispense, "", "reg_id", 0, , False, , 1)
                Case "sc"
                    clsOther.addColumn(pgrdDispense, "", "regStatus_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "状态", "regStatus_name", 80)
                    clsOther.addColumn(pgrdDispense, "诊症编号", "consult_id", 125)
                    clsOther.addColumn(pgrdDispense, "病人编号", "pat_id", 125)
                    clsOther.addColumn(pgrdDispense, "中文姓名", "pat_chi_name", 185)
                    clsOther.addColumn(pgrdDispense, "英文姓名", "pat_eng_name", 215, , False)
                    clsOther.addColumn(pgrdDispense, "医师姓名", "consult_cmp_name", 120)
                    clsOther.addColumn(pgrdDispense, "", "reg_id", 0, , False, , 1)
                Case "en"
                    clsOther.addColumn(pgrdDispense, "", "regStatus_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "Status", "regStatus_name", 80)
                    clsOther.addColumn(pgrdDispense, "Consultation ID", "consult_id", 125)
                    clsOther.addColumn(pgrdDispense, "Patient ID", "pat_id", 125)
                    clsOther.addColumn(pgrdDispense, "Patient Name", "pat_chi_name", 185, , False)
                    clsOther.addColumn(pgrdDispense, "Patient Name", "pat_eng_name", 215)
                    clsOther.addColumn(pgrdDispense, "CMP", "consult_cmp_name", 120)
                    clsOther.addColumn(pgrdDispense, "", "reg_id", 0, , False, , 1)
            End Select
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Columns for the dispense rows of one get-medicine registration. dispense_id and dispense_no
    ''' stay as zero-width key columns, while dispense_id_long is the one shown with a header.
    ''' </summary>
    Public Sub addGetMedDispenseColumns(ByVal pgrdDispense As DataGridView)
        Try
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_no", 0, , False, , 1)

                    clsOther.addColumn(pgrdDispense, "配藥編號", "dispense_id_long", 100)
                    clsOther.addColumn(pgrdDispense, "", "regStatus_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "狀態", "regStatus_name", 80)

                Case "sc"
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "配药编号", "dispense_id_long", 100)
                    clsOther.addColumn(pgrdDispense, "", "regStatus_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "状态", "regStatus_name", 80)

                Case "en"
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "Dispense ID", "dispense_id_long", 100)
                    clsOther.addColumn(pgrdDispense, "", "regStatus_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "Status", "regStatus_name", 80)
            End Select

        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Columns for the dispense detail grid. The zero-width columns carry fields such as
    ''' dispenseDtl_dispense_qty and dispHist_barCode, which chkStock and updateHerbDetail read by
    ''' those names from detail rows. herb_id appears twice, once shown and once at zero width.
    ''' </summary>
    Public Sub addDispDetailColumns(ByVal pgrdDispense As DataGridView)
        Try

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdDispense, "狀態", "dispenseDtl_status", 80)
                    clsOther.addColumn(pgrdDispense, "編號", "herb_id", 80)
                    clsOther.addColumn(pgrdDispense, "名稱", "dispenseDtl_name", 185)
                    clsOther.addColumn(pgrdDispense, "品牌", "dispenseDtl_brand", 75)
                    clsOther.addColumn(pgrdDispense, "類", "dispense_combo", 55)
                    ' The quantity is shown with one decimal and right-aligned, matching the
                    ' one-decimal text made by getDispQtyValue.
                    clsOther.addColumn(pgrdDispense, "數量", "dispenseDtl_pres_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_unit", 75)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_batch_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_expiry_dt", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "備註", "dispenseDtl_remark", 80)
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "herb_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_combo", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_dispense_qty", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_barcode", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispHist_barCode", 0, , False, , 1)
                Case "sc"
                    clsOther.addColumn(pgrdDispense, "状态", "dispenseDtl_status", 80)
                    clsOther.addColumn(pgrdDispense, "编号", "herb_id", 80)
                    clsOther.addColumn(pgrdDispense, "名称", "dispenseDtl_name", 185)
                    clsOther.addColumn(pgrdDispense, "品牌", "dispenseDtl_brand", 75)
                    clsOther.addColumn(pgrdDispense, "类", "dispense_combo", 55)
                    clsOther.addColumn(pgrdDispense, "数量", "dispenseDtl_pres_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_unit", 75)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_batch_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_expiry_dt", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "备注", "dispenseDtl_remark", 80)
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "herb_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_combo", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_dispense_qty", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_barcode", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispHist_barCode", 0, , False, , 1)
                Case "en"
                    clsOther.addColumn(pgrdDispense, "Status", "dispenseDtl_status", 80)
                    clsOther.addColumn(pgrdDispense, "Item ID", "herb_id", 80)
                    clsOther.addColumn(pgrdDispense, "Item Name", "dispenseDtl_name", 185)
                    clsOther.addColumn(pgrdDispense, "Brand", "dispenseDtl_brand", 75)
                    clsOther.addColumn(pgrdDispense, "Type", "dispense_combo", 55)
                    clsOther.addColumn(pgrdDispense, "Qty.", "dispenseDtl_pres_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_unit", 75)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_batch_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_expiry_dt", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "Remark", "dispenseDtl_remark", 80)
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "herb_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_combo", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_dispense_qty", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_barcode", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispHist_barCode", 0, , False, , 1)
            End Select
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Hand-dispense variant. It adds a per-time quantity column before the total and binds
    ''' dispenseDtl_unit twice, so each quantity has its unit beside it; the second unit header is a
    ''' single space.
    ''' </summary>
    Public Sub addHandDispDetailColumns(ByVal pgrdDispense As DataGridView)
        Try

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrdDispense, "狀態", "dispenseDtl_status", 80)
                    clsOther.addColumn(pgrdDispense, "編號", "herb_id", 80)
                    clsOther.addColumn(pgrdDispense, "名稱", "dispenseDtl_name", 185)
                    clsOther.addColumn(pgrdDispense, "品牌", "dispenseDtl_brand", 75)
                    clsOther.addColumn(pgrdDispense, "類", "dispense_combo", 55)
                    clsOther.addColumn(pgrdDispense, "每次數量", "dispenseDtl_each_pres_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_unit", 75)
                    clsOther.addColumn(pgrdDispense, "總數量", "dispenseDtl_pres_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrdDispense, " ", "dispenseDtl_unit", 75)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_batch_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_expiry_dt", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "備註", "dispenseDtl_remark", 100)
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "herb_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_combo", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_dispense_qty", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_barcode", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispHist_barCode", 0, , False, , 1)
                Case "sc"
                    clsOther.addColumn(pgrdDispense, "状态", "dispenseDtl_status", 80)
                    clsOther.addColumn(pgrdDispense, "编号", "herb_id", 80)
                    clsOther.addColumn(pgrdDispense, "名称", "dispenseDtl_name", 185)
                    clsOther.addColumn(pgrdDispense, "品牌", "dispenseDtl_brand", 75)
                    clsOther.addColumn(pgrdDispense, "类", "dispense_combo", 55)
                    clsOther.addColumn(pgrdDispense, "每次数量", "dispenseDtl_each_pres_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_unit", 75)
                    clsOther.addColumn(pgrdDispense, "总数量", "dispenseDtl_pres_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrdDispense, " ", "dispenseDtl_unit", 75)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_batch_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_expiry_dt", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "备注", "dispenseDtl_remark", 100)
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "herb_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_combo", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_dispense_qty", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_barcode", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispHist_barCode", 0, , False, , 1)
                Case "en"
                    clsOther.addColumn(pgrdDispense, "Status", "dispenseDtl_status", 80)
                    clsOther.addColumn(pgrdDispense, "Item ID", "herb_id", 80)
                    clsOther.addColumn(pgrdDispense, "Item Name", "dispenseDtl_name", 185)
                    clsOther.addColumn(pgrdDispense, "Brand", "dispenseDtl_brand", 75)
                    clsOther.addColumn(pgrdDispense, "Type", "dispense_combo", 55)
                    clsOther.addColumn(pgrdDispense, "Qty./Time", "dispenseDtl_each_pres_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_unit", 75)
                    clsOther.addColumn(pgrdDispense, "Total Qty.", "dispenseDtl_pres_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrdDispense, " ", "dispenseDtl_unit", 75)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_batch_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_expiry_dt", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "Remark", "dispenseDtl_remark", 100)
                    clsOther.addColumn(pgrdDispense, "", "dispense_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispense_no", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "herb_id", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_combo", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_dispense_qty", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispenseDtl_barcode", 0, , False, , 1)
                    clsOther.addColumn(pgrdDispense, "", "dispHist_barCode", 0, , False, , 1)
            End Select
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try

    End Sub

    Property PatID() As String
        Get
            PatID = sPatID
        End Get
        Set(ByVal value As String)
            sPatID = value
        End Set
    End Property

    Property RegID() As String
        Get
            RegID = sRegID
        End Get
        Set(ByVal value As String)
            sRegID = value
        End Set
    End Property

    Property ConsultID() As String
        Get
            ConsultID = sConsultID
        End Get
        Set(ByVal value As String)
            sConsultID = value
        End Set
    End Property

    Property DispenseID() As String
        Get

            DispenseID = sDispenseID
        End Get
        Set(ByVal value As String)
            sDispenseID = value
        End Set
    End Property

    Property PresID() As String
        Get
            PresID = sPresID
        End Get
        Set(ByVal value As String)
            sPresID = value
        End Set
    End Property

    Property DispenseNo() As String
        Get
            DispenseNo = sDispenseNo
        End Get
        Set(ByVal value As String)
            sDispenseNo = value
        End Set
    End Property

    ''' <summary>
    ''' Set by isPackSet from the stored setting; callers may override it afterwards.
    ''' </summary>
    Property PackMachine() As Boolean
        Get
            PackMachine = bPackMachine
        End Get
        Set(ByVal value As Boolean)
            bPackMachine = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by setBalance together with ComPort.
    ''' </summary>
    Property BalanceSet() As Boolean
        Get
            BalanceSet = bBalanceSet
        End Get
        Set(ByVal value As Boolean)
            bBalanceSet = value
        End Set
    End Property

    Property ComPort() As String
        Get
            ComPort = sComPort
        End Get
        Set(ByVal value As String)
            sComPort = value
        End Set
    End Property

    Property Notice() As String
        Get
            Notice = sNotice
        End Get
        Set(ByVal value As String)
            sNotice = value
        End Set
    End Property

    Property IsDispense() As Boolean
        Get
            IsDispense = bIsDispense
        End Get
        Set(ByVal value As Boolean)
            bIsDispense = value
        End Set
    End Property

    Property Is1DCode() As Boolean
        Get
            Is1DCode = bIs1DCode
        End Get
        Set(ByVal value As Boolean)
            bIs1DCode = value
        End Set
    End Property

    Property IsUseScanner() As Boolean
        Get
            IsUseScanner = bIsUseScanner
        End Get
        Set(ByVal value As Boolean)
            bIsUseScanner = value
        End Set
    End Property

    Property IsCompleteAll() As Boolean
        Get
            IsCompleteAll = bIsCompleteAll
        End Get
        Set(ByVal value As Boolean)
            bIsCompleteAll = value
        End Set
    End Property

    Property HerbID() As String
        Get
            HerbID = sHerbID
        End Get
        Set(ByVal value As String)
            sHerbID = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes sCode: the raw code from the last scan, or the herb barcode that isValidInputHerb
    ''' fills for a typed entry.
    ''' </summary>
    Property Barcode() As String
        Get
            Barcode = sCode
        End Get
        Set(ByVal value As String)
            sCode = value
        End Set
    End Property

    Property BatchNo() As String
        Get
            BatchNo = sBatchNo
        End Get
        Set(ByVal value As String)
            sBatchNo = value
        End Set
    End Property

    Property ExpiryDt() As Date
        Get
            ExpiryDt = dtExpiryDt
        End Get
        Set(ByVal value As Date)
            dtExpiryDt = value
        End Set
    End Property

    Property Weight() As Double
        Get
            Weight = dWeight
        End Get
        Set(ByVal value As Double)
            dWeight = value
        End Set
    End Property

    Property Ratio() As Double
        Get
            Ratio = dRatio
        End Get
        Set(ByVal value As Double)
            dRatio = value
        End Set
    End Property
    Property StaffID() As String
        Get
            StaffID = sStaffID
        End Get
        Set(ByVal value As String)
            sStaffID = value
        End Set
    End Property

    Property MixPatch() As Boolean
        Get
            MixPatch = bMixPatch
        End Get
        Set(ByVal value As Boolean)
            bMixPatch = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes bIsGs1Code, which validateTheCode sets True only for a code accepted in the
    ''' DravovanGs1 form.
    ''' </summary>
    Property BIsGs1Code1() As Boolean
        Get
            BIsGs1Code1 = bIsGs1Code
        End Get
        Set(ByVal value As Boolean)
            bIsGs1Code = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the dynBar_val of the named layout row. With no such row the (0) index throws, and
    ''' the calling method's Catch handles it; the name is placed in the filter as given.
    ''' </summary>
    Private Function getDynBarValue(ByVal sDynBarName As String) As String
        Return dtBarcode.Select("dynBar_name = '" & sDynBarName & "'")(0)("dynBar_val")
    End Function

    ''' <summary>
    ''' Reads location_id of the dispense row through sExReader on the current dbDisp; unlike the
    ''' read methods below, it does not replace dbDisp.
    ''' </summary>
    Public Function getRegLocationID(ByVal sDispId As String) As String
        Return dbDisp.sExReader(String.Format("SELECT * FROM dispense WHERE dispense_id='{0}'", Replace(sDispId, "'", "''")), "location_id")
    End Function

    ''' <summary>
    ''' Parses one code into the class fields and returns True when it is accepted. With
    ''' piIsScanCode = 1 the order is: the DravovanGs1 form; a code split by the layout delimiter
    ''' into exactly the configured number of fields; an undelimited code longer than 13 characters
    ''' with 'A' at index 4 or 5; any other undelimited code as a 1D barcode. Any other piIsScanCode
    ''' takes psCode as a typed herb id. Messages are shown here; exceptions are logged and return
    ''' False.
    ''' </summary>
    Public Function validateTheCode(ByVal psCode As String, ByVal piIsScanCode As Integer, ByVal pdtBarcode As DataTable) As Boolean

        Try
            Dim sd As String
            Dim sm As String
            Dim sy As String
            Dim aryCode() As String
            Dim cult As CultureInfo = CultureInfo.InvariantCulture

            ' Stored before parsing, so getDynBarValue and a later get2DBarCodeInsertData use this
            ' layout.
            dtBarcode = pdtBarcode

            If piIsScanCode = 1 Then

                ' DravovanGs1 parses the raw text, and its IsDravovanGs1Spec flag decides whether
                ' its fields are taken.
                Dim oDravovanGs1Barcode As New DravovanGs1(psCode)
                ' A code that matches the DravovanGs1 format returns here, before any
                ' dynamic-barcode setting is read, so this form does not need dtBarcode.
                If oDravovanGs1Barcode.IsDravovanGs1Spec Then
                    bIs1DCode = False
                    sCode = psCode
                    sBatchNo = oDravovanGs1Barcode.BatchNo
                    dtExpiryDt = oDravovanGs1Barcode.ExpiryDt
                    sHerbID = oDravovanGs1Barcode.HerbID
                    dRatio = oDravovanGs1Barcode.Ratio
                    dWeight = oDravovanGs1Barcode.Weight

                    ' sBatchNo is what the caller sees. From here on it carries the outer pack
                    ' number; the dispense history takes the plain batch number through
                    ' get2DBarCodeInsertData.
                    sBatchNo &= " 外包装序号:" & oDravovanGs1Barcode.PackNo
                    bIsGs1Code = True
                    bIsUseScanner = True
                    Return True
                Else
                    ' Cleared before the other scan forms are tried, so BIsGs1Code1 reports only
                    ' on the latest scan.
                    bIsGs1Code = False

                End If

                ' The delimiter value is converted to a single Char, so only its first character
                ' splits the trimmed code.
                aryCode = psCode.Trim().Split(New Char() {getDynBarValue("delimiter")})
                ' A single element means no delimiter was found, and the code is handled as an
                ' undelimited form further down.
                If aryCode.Length > 1 Then
                    ' The field count must equal the layout's length setting exactly, and the
                    ' index settings then pick each field. For example, with delimiter "|",
                    ' item_id 0 and batch_no 1, the code "H01|B9|..." gives herb H01 and batch B9.
                    If aryCode.Length = getDynBarValue("length") Then
                        ' With MixPatch set, a new scan must carry the same herb as the one
                        ' already held in sHerbID.
                        If bMixPatch AndAlso sHerbID <> aryCode(getDynBarValue("item_id")).Trim Then
                            ' Rejected before any field changes, so the held herb stays as it was.
                            MsgBox("药品编号不同", MsgBoxStyle.Exclamation, "提示")
                            Return False
                        End If
                        bIs1DCode = False
                        sCode = psCode
                        sHerbID = aryCode(getDynBarValue("item_id")).Trim

                        sBatchNo = aryCode(getDynBarValue("batch_no")).Trim

                        ' The expiry is kept only when it matches expiry_date_format exactly under
                        ' the invariant culture. The parsed date is formatted as text and
                        ' converted back into dtExpiryDt.
                        Dim sExpiryDate As String = aryCode(getDynBarValue("expiry_date"))
                        If Date.TryParseExact(sExpiryDate, getDynBarValue("expiry_date_format"), cult, DateTimeStyles.None, New Date) Then
                            dtExpiryDt = Date.ParseExact(aryCode(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), cult).ToString("yyyy/MM/dd")
                        End If
                        ' CDbl throws on a non-numeric weight or ratio. That lands in the Catch
                        ' and returns False after sCode, sHerbID and sBatchNo have already
                        ' changed.
                        dWeight = CDbl(aryCode(getDynBarValue("weight")).Trim)
                        dRatio = CDbl(aryCode(getDynBarValue("ratio")).Trim)

                    Else
                        ' A delimited code with the wrong field count is rejected with a format
                        ' message in msLang.
                        Select Case msLang
                            Case "tc"
                                MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("条码格式错误", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Incorrect barcode format", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        Return False

                    End If
                Else
                    ' Undelimited codes longer than 13 characters end in a four-digit MMYY expiry.
                    ' With 'A' at index 4, the code "1234A5678X0925" (14 characters) gives herb
                    ' "1234", batch Substring(4, 6) = "A5678X" (the 'A' included), month "09" and
                    ' year "20" + "25".
                    If psCode.Length > 13 Then
                        If psCode.Substring(4, 1) = "A" Or psCode.Substring(4, 1) = "a" Then
                            sCode = psCode
                            sHerbID = psCode.Substring(0, 4)
                            sBatchNo = psCode.Substring(4, psCode.Length - 8)

                            sy = "20" + psCode.Substring((psCode.Length - 2), 2)
                            sm = psCode.Substring((psCode.Length - 4), 2)
                            sd = "01"
                            ' The TryParse result is discarded and only guards the Parse calls.
                            ' The expiry becomes the last day of the MMYY month: the first of
                            ' month 09 moves forward one month to the first of month 10, and one
                            ' day back gives the 30th of month 09.
                            If Date.TryParse(sy & "/" & sm & "/01", Now) Then
                                dtExpiryDt = Date.Parse(sy & "/" & sm & "/" & sd)
                                dtExpiryDt = Date.Parse(dtExpiryDt.AddMonths(1).ToString("yyyy/MM") & "/01").AddDays(-1)
                            Else
                                Select Case msLang
                                    Case "tc"
                                        MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation, "提示")
                                    Case "sc"
                                        MsgBox("条码格式错误", MsgBoxStyle.Exclamation, "提示")
                                    Case "en"
                                        MsgBox("Incorrect barcode format", MsgBoxStyle.Exclamation, "Information")
                                    Case Else
                                        MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation, "提示")
                                End Select
                                Return False
                            End If
                            bIs1DCode = False
                        ElseIf psCode.Substring(5, 1) = "A" Or psCode.Substring(5, 1) = "a" Then
                            sCode = psCode
                            sHerbID = psCode.Substring(0, 5)
                            sBatchNo = psCode.Substring(5, psCode.Length - 9)
                            sy = "20" + psCode.Substring((psCode.Length - 2), 2)
                            sm = psCode.Substring((psCode.Length - 4), 2)
                            sd = "01"
                            If Date.TryParse(sy & "/" & sm & "/01", Now) Then
                                dtExpiryDt = Date.Parse(sy & "/" & sm & "/" & sd)
                                dtExpiryDt = Date.Parse(dtExpiryDt.AddMonths(1).ToString("yyyy/MM") & "/01").AddDays(-1)
                            Else
                                Select Case msLang
                                    Case "tc"
                                        MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation, "提示")
                                    Case "sc"
                                        MsgBox("条码格式错误", MsgBoxStyle.Exclamation, "提示")
                                    Case "en"
                                        MsgBox("Incorrect barcode format", MsgBoxStyle.Exclamation, "Information")
                                    Case Else
                                        MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation, "提示")
                                End Select
                                Return False
                            End If
                            bIs1DCode = False
                        Else    ' GS1
                            ' The DravovanGs1 parse has already failed for this code, so a code
                            ' starting with "010" here is reported as a malformed GS1 code rather
                            ' than being taken as a plain 1D code.
                            If psCode.StartsWith("010") Then
                                Select Case msLang
                                    Case "tc"
                                        MsgBox("GS1條碼格式錯誤", MsgBoxStyle.Exclamation, "提示")
                                    Case "sc"
                                        MsgBox("GS1条码格式错误", MsgBoxStyle.Exclamation, "提示")
                                    Case "en"
                                        MsgBox("Incorrect GS1 barcode format", MsgBoxStyle.Exclamation, "Information")
                                    Case Else
                                        MsgBox("GS1條碼格式錯誤", MsgBoxStyle.Exclamation, "提示")
                                End Select
                                Return False
                            Else
                                ' Any other long undelimited code is taken whole, trimmed, as the
                                ' herb id with no expiry, so isValidBatch passes it without
                                ' asking.
                                bIs1DCode = True
                                sCode = psCode
                                sHerbID = aryCode(0).Trim
                            End If
                        End If

                    Else
                        ' Codes of 13 characters or fewer are 1D barcodes: only sCode changes, and
                        ' sHerbID keeps its previous value for the lookup that follows.
                        bIs1DCode = True
                        sCode = aryCode(0)
                    End If

                End If
                bIsUseScanner = True
            Else
                ' Typed entry: the text itself is the herb id, and the barcode fields keep their
                ' values.
                bIsUseScanner = False
                sHerbID = psCode
                validateTheCode = True
            End If
            ' Every path that reaches here is accepted; rejections have already returned False.
            validateTheCode = True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            validateTheCode = False
        End Try
    End Function

    ''' <summary>
    ''' Accepts the looked-up herb only when its herb_id appears in the dispense detail grid, whose
    ''' DataSource must be a DataView. For a typed entry, the herb's stored barcode becomes sCode,
    ''' so later steps have a code either way. An empty lookup, an unlisted herb or any exception
    ''' returns False.
    ''' </summary>
    Public Function isValidInputHerb(ByVal pdvHerbInfo As DataView, ByVal pgrdDispDtl As DataGridView) As Boolean

        Try
            Dim odvDispDtl As DataView = pgrdDispDtl.DataSource

            If pdvHerbInfo.Count = 0 Then
                Return False
            Else
                If odvDispDtl.ToTable().Select("herb_id = '" & pdvHerbInfo(0)("herb_id") & "'").Length > 0 Then
                    If Not IsUseScanner Then
                        sCode = pdvHerbInfo(0)("herb_barcode").ToString
                    End If
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks only codes that carry an expiry (bIs1DCode False). The comparison is by calendar
    ''' date: an expiry of today passes, an earlier day asks the user whether to continue, and the
    ''' answer decides the result.
    ''' </summary>
    Public Function isValidBatch() As Boolean
        Try

            If Not bIs1DCode Then
                ' Year, then month, then day are compared. An expiry one day earlier in the
                ' current month counts as expired, as does any earlier month, while an expiry of
                ' today does not.
                If dtExpiryDt.Year < Now.Year Or (dtExpiryDt.Year = Now.Year AndAlso dtExpiryDt.Month < Now.Month) Or (dtExpiryDt.Year = Now.Year AndAlso dtExpiryDt.Month = Now.Month AndAlso dtExpiryDt.Day < Now.Day) Then
                    Dim smsg$ = "該批次的藥物已過期，是否繼續?"
                    Dim stitle$ = "提示"
                    Select Case msLang
                        Case "sc"
                            smsg$ = "该批次的药物已过期，是否继续?"
                            stitle$ = "提示"
                        Case "en"
                            smsg$ = "Date expired, continue?"
                            stitle$ = "Information"
                    End Select

                    If MessageBox.Show(smsg, stitle$, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.No Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
            Return True

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the accepted weighing range for the herb's prescribed quantity. It finds the herb's
    ''' detail row, picks one of the two tolerance rules by comparing the quantity with the
    ''' threshold, and applies that rule's tolerance below and above the quantity.
    ''' </summary>
    Public Function calDispBound(ByVal pdvDispDtl As DataView, ByVal pdvHerbInfo As DataView) As Double()
        Dim adBound(1) As Double

        Try

            Dim odRow() As DataRow = pdvDispDtl.ToTable.Select("herb_id = '" & pdvHerbInfo(0)("herb_id") & "'")

            With odRow(0)
                ' A quantity below disgram uses the true* settings; a quantity at or above it uses
                ' the false* settings.
                If CDbl(.Item("dispenseDtl_pres_qty").ToString) < disgram Then
                    ' A unit setting of 0 makes the increase a percentage: quantity 10 with
                    ' increase 5 gives 9.5 to 10.5. Any other unit value makes it an absolute
                    ' amount: quantity 10 with increase 2 gives 8 to 12.
                    If trueunit = 0 Then
                        adBound(0) = CDbl(.Item("dispenseDtl_pres_qty")) * (1 - (trueincrease / 100))
                        adBound(1) = CDbl(.Item("dispenseDtl_pres_qty")) * (1 + (trueincrease / 100))
                    Else
                        adBound(0) = CDbl(.Item("dispenseDtl_pres_qty")) - trueincrease
                        adBound(1) = CDbl(.Item("dispenseDtl_pres_qty")) + trueincrease
                    End If

                Else
                    If falseunit = 0 Then
                        adBound(0) = CDbl(.Item("dispenseDtl_pres_qty")) * (1 - (falseincrease / 100))
                        adBound(1) = CDbl(.Item("dispenseDtl_pres_qty")) * (1 + (falseincrease / 100))
                    Else
                        adBound(0) = CDbl(.Item("dispenseDtl_pres_qty")) - falseincrease
                        adBound(1) = CDbl(.Item("dispenseDtl_pres_qty")) + falseincrease
                    End If

                End If
            End With
            ' Index 0 is the lower bound and index 1 the upper. Nothing is returned when the herb
            ' has no detail row or its quantity is not numeric.
            Return adBound

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Accepts the completed text of any of the three languages, whatever msLang is.
    ''' </summary>
    Public Function isDispensedHerb(ByVal psStatus As String) As Boolean
        Try
            If psStatus = "已調配" Or psStatus = "已调配" Or psStatus = "Completed" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' loadCOMPort answers with the traditional-Chinese not-used text when no port is configured;
    ''' the simplified and English texts are checked as well. Any other answer is taken as the port
    ''' name.
    ''' </summary>
    Public Sub setBalance()
        Dim sBalance As String
        Try
            sBalance = loadCOMPort()
            If sBalance = "沒有使用" Or sBalance = "没有使用" Or sBalance = "Deactivate" Then
                bBalanceSet = False
                sComPort = "-1"
            Else
                bBalanceSet = True
                sComPort = sBalance
            End If

        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The notice is read as text (bReturnStr True). An unreadable setting makes readGenSetVal
    ''' return -1, which is stored as the text "-1".
    ''' </summary>
    Public Sub setDispenseNotice()
        Try
            sNotice = readGenSetVal("dispense_notice", True)
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rounds to pdRound decimals first, then truncates to one decimal. For example 2.46 stays
    ''' 2.46, times 10 is 24.6, truncates to 24, and gives "2.4"; 2.449 rounds to 2.45 and also
    ''' gives "2.4". Math.Round uses banker's rounding for exact midpoints.
    ''' </summary>
    Public Function getDispQtyValue(ByVal pdValue As Double, Optional ByVal pdRound As Integer = 2) As String
        Try
            Dim dRoundValue As Double = Math.Round(pdValue, pdRound)

            Return (Math.Truncate(dRoundValue * 10) / 10).ToString("0.0")

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Completes a whole dispense in one step. It reads the detail rows, checks stock for each,
    ''' marks each as completed in msLang, and hands them to updateHerbDetail, which writes
    ''' everything in one transaction. A stock shortage or exception returns False.
    ''' </summary>
    Public Function compeleteDispInList(ByVal psDispenseID As String, ByVal psDispenseNo As String, ByVal psStaff As String, ByVal psStaffID As String, ByVal psStaffTC As String, ByVal psStaffSC As String, ByVal psStaffEN As String, ByVal pdtItemList As DataTable, ByVal psItemEngName As String, Optional ByVal piPayDisp As Integer = 0) As Boolean

        Try

            ' readDispenseDetail replaces dbDisp, so the transaction in updateHerbDetail opens on
            ' the instance created for this read.
            Dim odvDispDtl As DataView = readDispenseDetail(psDispenseID, psDispenseNo, psItemEngName)


            ' Stock for every item is checked before anything is written, so one short item stops
            ' the whole completion; Exit Function then returns False.
            For i As Integer = 0 To odvDispDtl.Count - 1
                If chkStock(odvDispDtl(i)) = False Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("藥物存量不足", MsgBoxStyle.Critical, "錯誤")
                        Case "sc"
                            MsgBox("药物存量不足", MsgBoxStyle.Critical, "錯誤")
                        Case "en"
                            MsgBox("Lack of Invertory", MsgBoxStyle.Critical, "Error")
                        Case Else
                            MsgBox("藥物存量不足", MsgBoxStyle.Critical, "錯誤")
                    End Select

                    Exit Function
                End If

            Next


            ' Statuses are set in memory in msLang's text, and updateHerbDetail writes each row.
            ' With any other msLang the statuses stay as read.
            For i As Integer = 0 To odvDispDtl.Count - 1
                Select Case msLang
                    Case "tc"
                        odvDispDtl(i)("dispenseDtl_status") = "已調配"
                    Case "sc"
                        odvDispDtl(i)("dispenseDtl_status") = "已调配"
                    Case "en"
                        odvDispDtl(i)("dispenseDtl_status") = "Completed"
                End Select

            Next


            ' dtBarcode is passed as it stands, so history codes that need splitting require a
            ' layout set by an earlier validateTheCode or updateHerbDetail call.
            Return updateHerbDetail(odvDispDtl, psStaff, psStaffID, psStaffTC, psStaffSC, psStaffEN, pdtItemList, dtBarcode, piPayDisp)


        Catch ex As Exception
            clsErrorLog.errLog(ex)

        End Try


    End Function

    ''' <summary>
    ''' True when every row has msLang's completed text. An empty view, or a language outside tc, sc
    ''' and en where no row is checked, also gives True.
    ''' </summary>
    Public Function isCompleteAllDispDetail(ByVal pdvDispDetail As DataView) As Boolean

        Try

            For i As Integer = 0 To pdvDispDetail.Count - 1
                Select Case msLang
                    Case "tc"
                        If pdvDispDetail(i)("dispenseDtl_status") <> "已調配" Then
                            Return False
                        End If

                    Case "sc"
                        If pdvDispDetail(i)("dispenseDtl_status") <> "已调配" Then
                            Return False
                        End If
                    Case "en"
                        If pdvDispDetail(i)("dispenseDtl_status") <> "Completed" Then
                            Return False
                        End If
                End Select

            Next

            Return True

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Writes piStatus to the registration through dispense_updateRegStatus. When pdbDisp is given,
    ''' the write runs on that instance, so updateHerbDetail keeps it inside its transaction;
    ''' otherwise dbDisp is used. The result of the write is not returned: True means only that no
    ''' exception occurred.
    ''' </summary>
    Public Function isCompleteAllDisp(ByVal psRegID As String, ByVal piStatus As Integer, ByVal psStaff As String, ByVal psDispID As String, ByVal psDispNo As String, Optional ByVal pdbDisp As DLL_Connection.clsDB = Nothing) As Boolean

        Try
            ' readDispense with one argument returns a new clsDB and leaves dbDisp untouched.
            Dim odvDispense As DataView = readDispense(psRegID).DataView
            odvDispense.RowFilter = "reg_id = '" & psRegID & "'AND (dispense_id = '" & psDispID & "' OR dispense_no <> '" & psDispNo & "') AND (regStatus_id >=7 or regStatus_id <9)"

            If odvDispense.Count <= 1 Then
                If pdbDisp Is Nothing Then
                    dbDisp.bExNonQuery(clsSQL.dispense_updateRegStatus(psRegID, piStatus, psStaff), True, , "tcma")
                Else
                    pdbDisp.bExNonQuery(clsSQL.dispense_updateRegStatus(psRegID, piStatus, psStaff), True, , "tcma")
                End If
            Else
                If pdbDisp Is Nothing Then
                    dbDisp.bExNonQuery(clsSQL.dispense_updateRegStatus(psRegID, piStatus, psStaff), True, , "tcma")
                Else
                    pdbDisp.bExNonQuery(clsSQL.dispense_updateRegStatus(psRegID, piStatus, psStaff), True, , "tcma")

                End If


            End If


            odvDispense.RowFilter = ""
            Return True

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False

        End Try
    End Function

    ' 1 reg, 1 pres, 1 dispense
    Public Function isCompleteAllDisp(ByVal pdvDisp As DataView, ByVal psRegID As String, ByVal piStatus As Integer, ByVal psStaff As String) As Boolean

        Try
            ' Narrows the caller's view to this registration's rows in a dispensing status, using
            ' msLang's texts. The status is written only when exactly one such row remains. With
            ' any other msLang the view keeps whatever filter it had.
            Select Case msLang
                Case "tc"
                    pdvDisp.RowFilter = "reg_id = '" & psRegID & "' and (regStatus_name = '配藥' or regStatus_name = '配藥中')"
                Case "sc"
                    pdvDisp.RowFilter = "reg_id = '" & psRegID & "' and (regStatus_name = '配药' or regStatus_name = '配药中')"
                Case "en"
                    pdvDisp.RowFilter = "reg_id = '" & psRegID & "' and (regStatus_name = 'Dispense' or regStatus_name = '(P) Dispense')"
            End Select

            If (pdvDisp.Count = 1) Then
                dbDisp.bExNonQuery(clsSQL.dispense_updateRegStatus(psRegID, piStatus, psStaff), True, , "tcma")

            End If

            ' Cleared because pdvDisp belongs to the caller; an exception before this point leaves
            ' the filter applied.
            pdvDisp.RowFilter = ""
            Return True

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Writes the registration status on dbDisp. The overload taking a clsDB runs the same
    ''' statement on the caller's instance so it can share a transaction. Exceptions return False
    ''' without logging.
    ''' </summary>
    Public Function updateStatus(ByVal psRegID As String, ByVal piCurrentStatus As Integer, ByVal psStaffName As String) As Boolean
        Try
            If Not dbDisp.bExNonQuery(clsSQL.updateStatus(psRegID, piCurrentStatus, psStaffName), True, , "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function updateStatus(ByVal pdb As DLL_Connection.clsDB, ByVal psRegID As String, ByVal piCurrentStatus As Integer, ByVal psStaffName As String) As Boolean
        Try
            If Not pdb.bExNonQuery(clsSQL.updateStatus(psRegID, piCurrentStatus, psStaffName), True, , "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates a dispense row for the get-medicine flow on pdb, creating a fresh clsDB when none is
    ''' passed, so that call runs outside any caller's transaction.
    ''' </summary>
    Public Function updateDispStatus(ByVal pdb As DLL_Connection.clsDB, ByVal psDispID As String, ByVal psDispNo As String, ByVal piCurrentStatus As Integer, ByVal psStaffName As String) As Boolean
        Try
            If pdb Is Nothing Then
                pdb = New DLL_Connection.clsDB
            End If

            If Not pdb.bExNonQuery(clsSQL.dispense_updateDispenseListForGetMed(psStaffName, psDispID, psDispNo, piCurrentStatus), True, , "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Variant for the dispensing screen: it records the staff name and id with the names in all
    ''' three languages, and runs on dbDisp.
    ''' </summary>
    Function updateDispStatus(ByVal psDispID As String, ByVal psDispNo As String, ByVal piCurrentStatus As Integer, ByVal psStaffName As String, ByVal psStaffID As String, ByVal psStaffTC As String, ByVal psStaffSC As String, ByVal psStaffEN As String) As Boolean
        Try
            If Not dbDisp.bExNonQuery(clsSQL.dispense_updateDispenseList(psStaffName, psStaffID, psStaffTC, psStaffSC, psStaffEN, psDispID, psDispNo, piCurrentStatus), True, , "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An exception is logged, and the function then returns its default, False.
    ''' </summary>
    Public Function updateDispStatusByRegID(ByVal pdb As DLL_Connection.clsDB, ByVal psRegID As String, ByVal piCurrentStatus As Integer, ByVal psStaffName As String) As Boolean
        Try
            If Not pdb.bExNonQuery(clsSQL.dispense_updateDispenseByRegID(psRegID, piCurrentStatus, psStaffName), True, , "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' Records a status for the registration in the temporary status store, which rollBackStatus
    ''' later reads. An exception also yields the default False.
    ''' </summary>
    Public Function insertTmpStatus(ByVal psRegID As String, ByVal pitmpStatusID As Integer) As Boolean
        Try
            If Not dbDisp.bExNonQuery(clsSQL.insertTmpStatus(psRegID, pitmpStatusID), True, , "tcma") Then
                Return False
            End If
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Restores the saved status, taken from the first row readTmpStatus returns, first to the
    ''' registration and then to the dispense row. The two writes are separate calls, so when the
    ''' second fails the first stays applied. No saved row makes dvTmp(0) throw, and the function
    ''' returns False.
    ''' </summary>
    Public Function rollBackStatus(ByVal psRegNo As String, ByVal psStaff_name As String, ByVal psStaffTC As String, ByVal psStaffID As String, ByVal psStaffSC As String, ByVal psStaffEN As String, ByVal psDispID As String, ByVal psDispNo As String) As Boolean
        Try
            Dim dvTmp As DataView = New DLL_Connection.clsDB(clsSQL.readTmpStatus(psRegNo)).DataView

            If Not updateStatus(psRegNo, dvTmp(0)("regStatus_id"), psStaff_name) Then
                Return False
            End If

            If Not updateDispStatus(psDispID, psDispNo, dvTmp(0)("regStatus_id"), psStaff_name, psStaffID, psStaffTC, psStaffSC, psStaffEN) Then
                Return False
            End If

            Return True
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' With piPayDisp = 1, regStatus_id is first set to 9, or 11 when getMed is nonzero, before
    ''' psColumn is written. Both statements run on pdb, so a caller's transaction covers them.
    ''' </summary>
    Public Function updateDispDB(ByVal pdb As DLL_Connection.clsDB, ByVal psColumn As String, ByVal psVal As String, ByVal pbString As Boolean, ByVal psRegID As String, ByVal psStaff As String, Optional ByVal piPayDisp As Integer = 0) As Boolean
        Try
            ' case 1128 pay dispense
            If piPayDisp = 1 Then
                If Not pdb.bExNonQuery(clsSQL.dispense_updateDispDB("regStatus_id", IIf(getMed = 0, 9, 11), pbString, psRegID, psStaff), True, , "tcma") Then
                    Return False
                End If
            End If

            If Not pdb.bExNonQuery(clsSQL.dispense_updateDispDB(psColumn, psVal, pbString, psRegID, psStaff), True, , "tcma") Then
                Return False
            End If
            Return True


        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the dispense list. With sDBType 0 the query is built without the key, and non-blank
    ''' Chinese and English names are decrypted here row by row. Otherwise the key and piPayDisp go
    ''' to the list query, and names come back as the query gives them. Any failure returns Nothing.
    ''' </summary>
    Public Function readDispenseList(ByVal psEncryptKey As String, ByVal pbShowComplete As Boolean, ByVal pdtSelectedDate As Date, Optional ByVal piPayDisp As Integer = 0) As DataView
        Try
            Dim odvDispList As DataView

            ' case 1128 pay dispense
            If sDBType = 0 Then
                odvDispList = New DLL_Connection.clsDB(clsSQL.fetchDispList(pbShowComplete, pdtSelectedDate)).DataView
            Else
                odvDispList = New DLL_Connection.clsDB(clsSQL.fetchDispList(pbShowComplete, pdtSelectedDate, psEncryptKey, piPayDisp)).DataView
            End If

            If sDBType = 0 Then
                For i As Integer = 0 To odvDispList.Count - 1

                    ' Blank names are skipped, since there is nothing to decrypt.
                    If odvDispList(i)("pat_chi_name").ToString.Trim <> "" Then
                        odvDispList(i)("pat_chi_name") = clsOther.AES_Decrypt(odvDispList(i)("pat_chi_name"), psEncryptKey)
                    End If
                    If odvDispList(i)("pat_eng_name").ToString.Trim <> "" Then
                        odvDispList(i)("pat_eng_name") = clsOther.AES_Decrypt(odvDispList(i)("pat_eng_name"), psEncryptKey)
                    End If

                Next
            End If

            Return odvDispList
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The setting row is cached in dtGenSet, so the database is read at most once per instance. A
    ''' stored "0" means no packing machine; any other value, blank included, means one is
    ''' installed. Errors are logged and return False without setting PackMachine.
    ''' </summary>
    Public Function isPackSet() As Boolean
        Try
            If dtGenSet Is Nothing Then
                dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readGeneralSetting("packing_machine_installed"))
                dtGenSet = dbDisp.DataTable.Copy
            End If

            If dtGenSet.DefaultView(0)("genSet_val").ToString = "0" Then
                PackMachine = False
                Return False
            Else
                PackMachine = True
                Return True
            End If

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the setting as a Double by default, or as text when bReturnStr is True; the return
    ''' type is Object, so callers convert it. A missing row or non-numeric value returns -1. Each
    ''' call replaces dbDisp.
    ''' </summary>
    Public Function readGenSetVal(ByVal psGSName As String, Optional ByVal bReturnStr As Boolean = False)
        Try
            dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readGeneralSetting(psGSName))
            If Not bReturnStr Then
                Return CDbl(dbDisp.DataView(0)("genSet_val"))
            Else
                Return dbDisp.DataView(0)("genSet_val").ToString
            End If
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns pres_dispense from the prescription's first row, converted to Boolean. No row or an
    ''' unconvertible value logs the error and returns False.
    ''' </summary>
    Public Function isDispensable(ByVal psPresID As String) As Boolean
        Try

            dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readPrescription(psPresID))
            Return dbDisp.DataView(0)("pres_dispense")

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For sDBType 0, the names in the first row are decrypted in place, and the DataView of the
    ''' new dbDisp is returned; otherwise the key goes into the query. No row makes the in-place
    ''' decrypt throw, and Nothing is returned.
    ''' </summary>
    Public Function readPatInfo(ByVal psPatID As String, ByVal psEncryptKey As String) As DataView
        Try
            If sDBType = 0 Then
                dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readPatInfo(psPatID, ""))
                dbDisp.DataView(0)("pat_chi_name") = clsOther.AES_Decrypt(dbDisp.DataView(0)("pat_chi_name"), psEncryptKey)
                dbDisp.DataView(0)("pat_eng_name") = clsOther.AES_Decrypt(dbDisp.DataView(0)("pat_eng_name"), psEncryptKey)
            Else
                dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readPatInfo(psPatID, psEncryptKey))
            End If
            Return dbDisp.DataView

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new clsDB for the registration's dispense rows without touching dbDisp, so calling
    ''' it from updateHerbDetail leaves the instance holding the open transaction in place. On
    ''' failure it returns Nothing.
    ''' </summary>
    Public Function readDispense(ByVal psRegID As String) As DLL_Connection.clsDB
        Try
            Return New DLL_Connection.clsDB(clsSQL.dispense_readDispense(psRegID))
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Function
    ''' <summary>
    ''' This overload and the detail readers below replace dbDisp with the instance for their query
    ''' and return its DataView; failure returns Nothing.
    ''' </summary>
    Public Function readDispense(ByVal psDispID As String, ByVal psDispNo As String) As DataView
        Try
            dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readDispense(psDispID, psDispNo))
            Return dbDisp.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Function
    Public Function readDispenseDetail(ByVal psDispID As String, ByVal psDispNo As String, ByVal psItemEngName As String) As DataView
        Try
            dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readDispDetail(psDispID, psDispNo, psItemEngName))
            Return dbDisp.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Function


    Public Function readHandDispenseDetail(ByVal psDispID As String, ByVal psDispNo As String, ByVal psItemEngName As String) As DataView
        Try
            dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readHandDispDetail(psDispID, psDispNo, psItemEngName))
            Return dbDisp.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Function
    ''' <summary>
    ''' The argument only selects the lookup: empty searches by the scanned code sCode, and anything
    ''' else searches by sHerbID. Both fields are filled by validateTheCode or isValidInputHerb, so
    ''' one of them runs first.
    ''' </summary>
    Public Function readHerbInfo(Optional ByVal psCode As String = "") As DataView
        Try

            If psCode = "" Then
                dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readHerb(sCode, True))
            Else
                dbDisp = New DLL_Connection.clsDB(clsSQL.dispense_readHerb(sHerbID, False))
            End If

            Return dbDisp.DataView
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Function


    ''' <summary>
    ''' The stock query is built from the whole detail row. A negative result column in its first
    ''' row means there is not enough stock; no row, or an exception, also returns False.
    ''' </summary>
    Public Function chkStock(ByVal pdrvHerb As DataRowView) As Boolean
        Try

            Dim odvStock As DataView = New DLL_Connection.clsDB(clsSQL.dispense_chkHerbStk(pdrvHerb)).DataView
            Dim qty As String

            If pdrvHerb("dispenseDtl_dispense_qty").ToString = "0" Then
                qty = pdrvHerb("dispenseDtl_pres_qty")
            Else
                qty = pdrvHerb("dispenseDtl_dispense_qty")
            End If
            If CDbl(odvStock(0)("result")) < 0 Then
                Return False
            End If
            Return True

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Writes a finished dispense in one transaction on dbDisp. For each detail row it updates the
    ''' row and its stock and inserts one history row per scanned code. It then sets the dispense
    ''' list status and the registration status, and commits.
    ''' </summary>
    Public Function updateHerbDetail(ByVal pdvDispDetail As DataView, ByVal psStaff As String, ByVal psStaffID As String, ByVal psStaffTC As String, ByVal psStaffSC As String, ByVal psStaffEN As String, ByVal pdtItemList As DataTable, ByVal pdtBarcode As DataTable, Optional ByVal piPayDisp As Integer = 0) As Boolean

        dtBarcode = pdtBarcode

        Try
            ' The transaction opens on whichever instance dbDisp holds now. readDispense(sRegID)
            ' below uses its own instance, so the snapshot in odtTmp is read outside the
            ' transaction.
            dbDisp.beginTransaction()

            Dim aryBarCode() As String
            Dim odtTmp As DataTable = readDispense(sRegID).DataTable

            For i As Integer = 0 To pdvDispDetail.Count - 1

                ' Per item the order is detail row, then stock, then the history rows for its
                ' codes.
                If Not dbDisp.bExNonQuery(clsSQL.dispense_updateHerbDB(pdvDispDetail(i), psStaff), True, , "tcma") Then Return False

                If Not dbDisp.bExNonQuery(clsSQL.dispense_updateHerbStk(pdvDispDetail(i), pdtItemList), True, , "tcma") Then
                    Return False
                End If


                ' dispHist_barCode holds codes each followed by ';', so the last split element is
                ' the empty tail and the loop stops before it: "C1;C2;" gives C1 and C2. Empty
                ' entries in between are skipped.
                aryBarCode = pdvDispDetail(i)("dispHist_barCode").ToString.Trim.Split(";"c)

                For j As Integer = 0 To aryBarCode.Length - 2
                    If Not String.IsNullOrEmpty(aryBarCode(j)) Then
                        ' Each history row gets the raw code and its fields from
                        ' get2DBarCodeInsertData, which uses the dtBarcode set at the start of
                        ' this method.
                        If Not dbDisp.bExNonQuery(clsSQL.dispense_insertDipsHist(sPatID, _
                                                                                 sRegID, _
                                                                                 sDispenseID, _
                                                                                 sDispenseNo, _
                                                                                 pdvDispDetail(i)("herb_id"), _
                                                                                 aryBarCode(j), _
                                                                                 get2DBarCodeInsertData(aryBarCode(j)), _
                                                                                 psStaff, _
                                                                                 dtBarcode), True, , "tcma") Then
                            Return False
                        End If
                    End If
                Next
            Next

            ' case 1128 pay dispense
            If Not dbDisp.bExNonQuery(clsSQL.dispense_updateDispenseList(psStaff, psStaffID, psStaffTC, psStaffSC, psStaffEN, sDispenseID, sDispenseNo, IIf(piPayDisp = 0, IIf(getMed = 0, 9, 11), 5)), True, , "tcma") Then Return False

            ' The dispense list status written just above is 9, or 11 when getMed is nonzero, for
            ' a normal completion, and 5 when piPayDisp is set. In the local snapshot, this
            ' dispense, if dispensed on site, is then marked 9 so the check below counts it as
            ' done.
            If odtTmp.Select("dispense_id = '" & sDispenseID & "' AND dispense_no = '" & sDispenseNo & "' AND disp_at_site = 1").Length = 1 Then
                odtTmp.Select("dispense_id = '" & sDispenseID & "' AND dispense_no = '" & sDispenseNo & "' AND disp_at_site = 1")(0)("regStatus_id") = 9
            End If

            ' When another on-site dispense of the registration is still at status 7 or 8, the
            ' registration is set to 8; otherwise it takes the same final status as the dispense
            ' list. dbDisp is passed on, so this write joins the transaction.
            If odtTmp.Select("regStatus_id >=7 and regStatus_id < 9 AND disp_at_site = 1").Length > 0 Then
                If Not isCompleteAllDisp(RegID, 8, psStaff, sDispenseID, sDispenseNo, dbDisp) Then Return False

            Else
                If Not isCompleteAllDisp(RegID, IIf(piPayDisp = 0, IIf(getMed = 0, 9, 11), 5), psStaff, sDispenseID, sDispenseNo, dbDisp) Then Return False
            End If

            ' The commit is reached only after every write has succeeded; an exception goes to the
            ' Catch, which rolls back.
            Return dbDisp.bCommitTransaction(True)

        Catch ex As Exception
            dbDisp.bRollBackTransaction()
            clsErrorLog.errLog(ex)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Resets each detail row on dbDisp outside any transaction opened here. The result of each
    ''' statement is not checked, so True means only that no exception occurred.
    ''' </summary>
    Public Function dispense_resetHerbDB(ByVal pdvDispDetail As DataView, ByVal psStaff As String) As Boolean
        Try
            For i As Integer = 0 To pdvDispDetail.Count - 1
                dbDisp.bExNonQuery(clsSQL.dispense_resetHerbDB(pdvDispDetail(i), psStaff), True, , "tcma")
            Next
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores stock for each detail row on dbDisp; as above, only an exception makes it return
    ''' False.
    ''' </summary>
    Public Function recoverHerbStock(ByVal pdvDispDetail As DataView, ByVal psStaff As String) As Boolean
        Try
            For i As Integer = 0 To pdvDispDetail.Count - 1
                dbDisp.bExNonQuery(clsSQL.dispense_recoverHerbStk(pdvDispDetail(i)), True, , "tcma")
            Next
            Return True

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets every row back to msLang's pending text with a dispense quantity of 0. This happens in
    ''' memory only: nothing is written to the database, and the ByRef view is not replaced.
    ''' </summary>
    Public Function resetDispDetail(ByRef pdvDispDetail As DataView) As Boolean
        Try
            With pdvDispDetail
                Select Case msLang
                    Case "tc"
                        For i As Integer = 0 To pdvDispDetail.Count - 1

                            .Item(i)("dispenseDtl_status") = "未調配"
                            .Item(i)("dispenseDtl_dispense_qty") = 0

                        Next
                    Case "sc"
                        For i As Integer = 0 To pdvDispDetail.Count - 1

                            .Item(i)("dispenseDtl_status") = "未调配"
                            .Item(i)("dispenseDtl_dispense_qty") = 0

                        Next
                    Case "en"
                        For i As Integer = 0 To pdvDispDetail.Count - 1

                            .Item(i)("dispenseDtl_status") = "Pending"
                            .Item(i)("dispenseDtl_dispense_qty") = 0

                        Next
                End Select
            End With

            Return True


        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on pdb: the dispense list is set to status 10 with the reason, the detail is voided,
    ''' and, when piDispensed is 0, stock is restored for each item whose status is completed in any
    ''' language. The first failing statement returns False.
    ''' </summary>
    Public Function voidDispense(ByVal pdb As DLL_Connection.clsDB, ByVal psRegID As String, ByVal psDispID As String, ByVal psDispNo As String, ByVal psReason As String, ByVal piDispensed As Integer, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String, ByVal psItemEngName As String) As Boolean
        Try
            If Not pdb.bExNonQuery(clsSQL.dispense_voidDispList(psRegID, psStaff_tc, psStaff_sc, psStaff_en, 10, psReason), True, , "tcma") Then
                Return False
            End If

            If Not pdb.bExNonQuery(clsSQL.dispense_voidDispDetail(psDispID, psDispNo, psStaff_tc), True, , "tcma") Then
                Return False
            End If

            If piDispensed = 0 Then
                ' readDispenseDetail replaces dbDisp and reads through its own instance, not
                ' through pdb.
                Dim od As DataView = readDispenseDetail(psDispID, psDispNo, psItemEngName)

                For i As Integer = 0 To od.Count - 1
                    If od(i)("dispenseDtl_status").ToString.Trim.Equals("已調配") OrElse od(i)("dispenseDtl_status").ToString.Trim.Equals("已调配") OrElse od(i)("dispenseDtl_status").ToString.Trim.Equals("Completed") Then

                        If Not pdb.bExNonQuery(clsSQL.dispense_recoverHerbStk(od(i)), True, , "tcma") Then
                            Return False
                        End If

                    End If

                Next

            End If
            Return True

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes an order value to the named registration column through ucRegistration_updateOrder on
    ''' dbDisp; exceptions return False without logging.
    ''' </summary>
    Public Function updateOrder(ByVal psRegID As String, ByVal psColumn As String, ByVal piOrder As Integer) As Boolean
        Try
            If Not dbDisp.bExNonQuery(clsSQL.ucRegistration_updateOrder(psRegID, psColumn, piOrder), True, , "tcma") Then
                Return False
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Splits a code into the field list stored with a history row. Delimited codes are split on
    ''' the layout delimiter. Undelimited codes with 'A' at index 4 or 5 give an eight-entry list
    ''' with only batch and expiry filled. Anything else becomes a one-entry list holding the code.
    ''' A failure, such as a missing layout row, logs and returns Nothing.
    ''' </summary>
    Public Function get2DBarCodeInsertData(ByVal psBarCode As String) As ArrayList
        Try
            Dim arryReturnValues As New ArrayList
            Dim aryCode() As String

            ' A GS1 code gives its own fields, in the order of the delimited layout, with the
            ' plain batch number.
            Dim oGs1 As New DravovanGs1(psBarCode)
            If oGs1.IsDravovanGs1Spec Then
                arryReturnValues.AddRange(New String() {oGs1.HerbID, oGs1.BatchNo, oGs1.ExpiryDt.ToString("yyyyMMdd"), oGs1.Weight.ToString(), oGs1.Ratio.ToString(), oGs1.Sn, oGs1.PackNo, oGs1.LabelVer})
                Return arryReturnValues
            End If

            If psBarCode.IndexOf(dtBarcode.Select("dynBar_name = 'delimiter'")(0)("dynBar_val")) <> -1 Then
                aryCode = psBarCode.Split(dtBarcode.Select("dynBar_name = 'delimiter'")(0)("dynBar_val"))
            Else
                ' The patterns ignore case and choose the form validateTheCode chooses: 'A' at index
                ' 4, else at index 5.
                If (System.Text.RegularExpressions.Regex.IsMatch(psBarCode, "^.{4}A.*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) Then
                    ' Batch and expiry follow validateTheCode's rules. The expiry is the last day
                    ' of the MMYY month and is written in the layout's expiry_date_format, so it
                    ' has the same shape as a delimited code's expiry.
                    Dim sy As String = "20" + psBarCode.Substring((psBarCode.Length - 2), 2)
                    Dim sm As String = psBarCode.Substring((psBarCode.Length - 4), 2)
                    Dim sd As String = "01"
                    Dim result As Date = DateTime.Parse(sy & "/" & sm & "/" & sd)
                    result = result.AddMonths(1)
                    result = DateTime.Parse(result.ToString("yyyy/MM") & "/01")
                    result = result.AddDays(-1)
                    ' Herb, weight, ratio and the remaining positions stay empty, keeping the list
                    ' the same length as the other forms.
                    aryCode = New String() {"", psBarCode.Substring(4, psBarCode.Length - 8), result.ToString(dtBarcode.Select("dynBar_name = 'expiry_date_format'")(0)("dynBar_val")), "", "", "", "", ""}
                ElseIf (System.Text.RegularExpressions.Regex.IsMatch(psBarCode, "^.{5}A.*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) Then
                    Dim sy As String = "20" + psBarCode.Substring((psBarCode.Length - 2), 2)
                    Dim sm As String = psBarCode.Substring((psBarCode.Length - 4), 2)
                    Dim sd As String = "01"
                    Dim result As Date = DateTime.Parse(sy & "/" & sm & "/" & sd)
                    result = result.AddMonths(1)
                    result = DateTime.Parse(result.ToString("yyyy/MM") & "/01")
                    result = result.AddDays(-1)
                    aryCode = New String() {"", psBarCode.Substring(5, psBarCode.Length - 9), result.ToString(dtBarcode.Select("dynBar_name = 'expiry_date_format'")(0)("dynBar_val")), "", "", "", "", ""}
                Else
                    aryCode = psBarCode.Split(dtBarcode.Select("dynBar_name = 'delimiter'")(0)("dynBar_val"))
                End If
            End If

            For i As Integer = 0 To aryCode.Length - 1
                arryReturnValues.Add(aryCode(i))
            Next

            Return arryReturnValues

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function

#Region "get med"

    ''' <summary>
    ''' Builds the get-medicine list clsDB from the key and the two display filters; returns Nothing
    ''' on failure.
    ''' </summary>
    Public Function readGetMedList(ByVal psEncryptKey As String, ByVal isShowAll As Boolean, ByVal isShowToday As Boolean) As DLL_Connection.clsDB
        Try
            Return New DLL_Connection.clsDB(clsSQL.getMedicine_readList(psEncryptKey, isShowAll, isShowToday))
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Dispense status first, then registration status, both on dbDisp inside one transaction,
    ''' committed only when both succeed. Exceptions return False without logging.
    ''' </summary>
    Public Function updateGetMedStatus(ByVal psRegID As String, ByVal psDispID As String, ByVal psDispNo As String, ByVal piCurrentStatus As Integer, ByVal piRegStatus As Integer, ByVal psStaffName As String) As Boolean
        Try
            dbDisp.beginTransaction()
            If Not updateDispStatus(dbDisp, psDispID, psDispNo, piCurrentStatus, psStaffName) Then
                Return False
            End If
            If Not updateStatus(dbDisp, psRegID, piRegStatus, psStaffName) Then
                Return False
            End If
            If Not dbDisp.bCommitTransaction(True) Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same order, keyed on the registration alone: the dispense rows chosen by the registration id
    ''' are updated before the registration itself. Errors are logged.
    ''' </summary>
    Public Function rollBackGetMedStatus(ByVal psRegID As String, ByVal piCurrentStatus As Integer, ByVal piRegStatus As Integer, ByVal psStaffName As String) As Boolean
        Try
            dbDisp.beginTransaction()
            If Not updateDispStatusByRegID(dbDisp, psRegID, piCurrentStatus, psStaffName) Then
                Return False
            End If
            If Not updateStatus(dbDisp, psRegID, piRegStatus, psStaffName) Then
                Return False
            End If
            If Not dbDisp.bCommitTransaction(True) Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns the dispense rows of one registration for the get-medicine screen as a new clsDB, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function readGetMedDispList(ByVal psRegId As String) As DLL_Connection.clsDB
        Try
            Return New DLL_Connection.clsDB(clsSQL.readGetMedDispList(psRegId))
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Edit disp"


    ''' <summary>
    ''' Returns the detail rows as a DataTable without touching dbDisp. On failure an empty
    ''' DataTable comes back, so callers can loop over its rows without a Nothing check.
    ''' </summary>
    Public Function dtRecoverStock(ByVal psDispID As String, ByVal psDispNo As String, ByVal psItemEngName As String) As DataTable
        Try
            Return New DLL_Connection.clsDB(clsSQL.dispense_readDispDetail(psDispID, psDispNo, psItemEngName)).DataTable
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return New DataTable
        End Try
    End Function

#End Region

    ''' <summary>
    ''' True when no pay-dispense setting row exists, or when its value equals piCurrSetting; False
    ''' when they differ. There is no Try, so a query failure reaches the caller.
    ''' </summary>
    Function GetPayDispSetting(ByVal piCurrSetting As Integer) As Boolean
        Dim dtRec As DataTable = New DLL_Connection.clsDB(clsSQL.getPayDispSetting()).DataTable.Copy

        If dtRec.Rows.Count > 0 Then
            If dtRec.Rows(0)("genSet_val") <> piCurrSetting Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Finds the balance port in the local Config XML. Any read failure, an empty document, a
    ''' missing COMPort row or a blank value gives the not-used text, which setBalance treats as no
    ''' balance.
    ''' </summary>
    Private Function loadCOMPort() As String
        Dim sProjPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\.TCMA\Config"
        Dim sCurPath As String = Replace(Reflection.Assembly.GetExecutingAssembly().Location, "Lib\", "")
        Dim sConfigPath As String = ""

        ' A Config file under the user's documents folder (.TCMA\Config) takes priority. Otherwise
        ' the Config beside the program is used, located by removing "Lib\" from the assembly path
        ' and taking that path's folder.
        If System.IO.File.Exists(sProjPath) Then
            sConfigPath = sProjPath
        Else
            sConfigPath = sCurPath.Substring(0, sCurPath.LastIndexOf("\")) + "\Config"
        End If

        Dim dsConfig As New DataSet
        Dim rows() As DataRow = Nothing
        Try
            dsConfig.ReadXml(sConfigPath)
            If dsConfig.Tables.Count = 0 Then
                Return "沒有使用"
            Else
                ' The settings are read from the table named "setting", each row holding a name
                ' and a value.
                Dim dt As DataTable = dsConfig.Tables("setting")
                rows = dt.Select("name = 'COMPort'")
                If rows.Length > 0 Then
                    If rows(0)("value").ToString.Trim = "" Then
                        Return "沒有使用"
                    Else
                        Return rows(0)("value").ToString.Trim
                    End If
                Else
                    Return "沒有使用"
                End If
            End If
        Catch ex As Exception
            Return "沒有使用"
        End Try
    End Function

    ''' <summary>
    ''' No Try here: query errors reach the caller, as in fetchDispDtl below.
    ''' </summary>
    Public Function fetchDispInfo(ByVal psDispId As String, ByVal psDispNo As String) As DataTable
        Return New DLL_Connection.clsDB(clsSQL.fetchDispInfo(psDispId, psDispNo)).DataTable
    End Function

    Public Function fetchDispDtl(ByVal psDispId As String, ByVal psDispNo As String) As DataTable
        Return New DLL_Connection.clsDB(clsSQL.fetchDispDtl(psDispId, psDispNo)).DataTable
    End Function

    ''' <summary>
    ''' Lowers pres_redispense_times by RollbackTimes on pdb, so the update can join the caller's
    ''' transaction. Nothing is written when the stored count is blank or RollbackTimes is 0 or
    ''' less; for example, a count of 3 with RollbackTimes 1 becomes 2. A missing prescription makes
    ''' Rows(0) throw to the caller.
    ''' </summary>
    Function rollbackRedispenseCount(ByVal pdb As DLL_Connection.clsDB, ByVal ReDispID As String, ByVal RollbackTimes As Integer) As Boolean
        Dim dtRedispense As DataTable = New DLL_Connection.clsDB("select * from prescription where pres_id = '" & Replace(ReDispID, "'", "''") & "'").DataTable
        If dtRedispense.Rows(0)("pres_redispense_times").ToString <> "" AndAlso IsNumeric(RollbackTimes) AndAlso RollbackTimes > 0 Then
            If Not pdb.bExNonQuery("update prescription set pres_redispense_times = pres_redispense_times - " & RollbackTimes & " where pres_id = '" & Replace(ReDispID, "'", "''") & "'", True, , "tcma") Then Return False
        End If
        Return True
    End Function
End Class

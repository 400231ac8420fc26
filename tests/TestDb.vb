<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Rows of the tests' own in the tcma database, and answers to the message boxes.</summary>
Public Module TestDb

    ''' <summary>
    ''' Patient names are stored encrypted with this key, and the reads take it to decrypt them.
    ''' </summary>
    Public Const KEY As String = "clinic-key"

    Public Function Query(ByVal psSQL As String, ByVal ParamArray paValues() As Object) As DataTable
        ' Each call uses a new database object, outside any transaction a test has opened.
        Return New DLL_Connection.clsDB(Command(psSQL, paValues)).DataTable
    End Function

    Public Function Value(ByVal psSQL As String, ByVal ParamArray paValues() As Object) As Object
        ' Takes the first column of the first row; an empty result throws.
        Return Query(psSQL, paValues).Rows(0)(0)
    End Function

    Public Sub Exec(ByVal psSQL As String, ByVal ParamArray paValues() As Object)
        ' Every setup statement must succeed, so a failed insert stops the test at once.
        Assert.True(New DLL_Connection.clsDB().bExNonQuery(Command(psSQL, paValues)))
    End Sub

    Public Function Command(ByVal psSQL As String, ByVal paValues() As Object) As MySqlCommand
        Dim oCommand As New MySqlCommand(psSQL)
        For i As Integer = 0 To paValues.Length - 1
            ' Values bind by position as @p0, @p1 and so on; the SQL may use one more than once,
            ' as the patient insert does with @p1.
            oCommand.Parameters.AddWithValue("@p" & i, paValues(i))
        Next
        Return oCommand
    End Function

    Public Function Layout() As DataTable
        Return Query("SELECT * FROM dynamic_barcode")
    End Function

    ''' <summary>
    ''' A registration of a day of its own after 2030 (or of pdtDay) with one on-site dispense of two lines:
    ''' HerbA 6 g and HerbB 20 g, each herb with 100 in stock.
    ''' </summary>
    Public Class Visit
        ''' <summary>
        ''' Ten hex characters of a new GUID keep each visit's ids apart, so tests share the
        ''' database without clashing.
        ''' </summary>
        Public ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        Public ReadOnly RegID As String = "R" & Id, PatID As String = "P" & Id, DispID As String = "D" & Id, PresID As String = "S" & Id
        Public ReadOnly HerbA As String = "A" & Id, HerbB As String = "B" & Id
        Public ReadOnly Day As Date

        Public Sub New(Optional ByVal piStatus As Integer = 7, Optional ByVal pdtDay As Date = Nothing)
            ' Without pdtDay the day is one after the latest registration and never before
            ' 2030-01-02, so reads filtered by date see this visit alone.
            Day = If(pdtDay = Nothing, Value("SELECT GREATEST(IFNULL(MAX(reg_date), '2030-01-01'), '2030-01-01') + INTERVAL 1 DAY FROM registration"), pdtDay)
            ' Names are stored as base64 of AES encryption under KEY, the form the decrypting
            ' reads expect.
            Exec("INSERT INTO patient VALUES (@p0, TO_BASE64(AES_ENCRYPT('陳大文', @p1)), TO_BASE64(AES_ENCRYPT('Chan Tai Man', @p1)))", PatID, KEY)
            Exec("INSERT INTO registration (reg_id, pat_id, reg_date, regStatus_id) VALUES (@p0, @p1, @p2, @p3)", RegID, PatID, Day, piStatus)
            Exec("INSERT INTO consultation VALUES (@p0, @p1, '李醫師')", "C" & Id, RegID)
            Exec("INSERT INTO prescription VALUES (@p0, @p1, 1, 2)", PresID, "C" & Id)
            ' INSERT IGNORE lets every visit share location 1.
            Exec("INSERT IGNORE INTO location VALUES (1, '總店')")
            ' The dispense takes the registration's status.
            AddDispense(1, piStatus)
            ' Each herb's barcode is 9 followed by its id.
            Exec("INSERT INTO herb VALUES (@p0, @p1, '黃芪', 'Astragalus', 100), (@p2, @p3, '當歸', 'Angelica', 100)", HerbA, "9" & HerbA, HerbB, "9" & HerbB)
        End Sub

        Public Sub AddDispense(ByVal piNo As Integer, ByVal piStatus As Integer)
            Exec("INSERT INTO dispense (dispense_id, dispense_no, reg_id, pres_id, regStatus_id, location_id) VALUES (@p0, @p1, @p2, @p3, @p4, 1)", DispID, piNo, RegID, PresID, piStatus)
            ' HerbA takes 2 per time and 6 in total, HerbB 5 per time and 20 in total.
            Exec("INSERT INTO dispense_detail (dispense_id, dispense_no, herb_id, dispenseDtl_each_pres_qty, dispenseDtl_pres_qty) VALUES (@p0, @p1, @p2, 2, 6), (@p0, @p1, @p3, 5, 20)", DispID, piNo, HerbA, HerbB)
        End Sub

        Public Function Dispenser(Optional ByVal psLang As String = "tc", Optional ByVal piDBType As Integer = 0, Optional ByVal piGetMed As Integer = 0) As DLL_Dispense.clsDispense
            ' Every dispenser points at dispense number 1 of this visit.
            Dim oDisp As New DLL_Dispense.clsDispense(psLang, 0, piDBType, piGetMed)
            oDisp.RegID = RegID
            oDisp.PatID = PatID
            oDisp.DispenseID = DispID
            oDisp.DispenseNo = "1"
            Return oDisp
        End Function

        Public Function Stock(ByVal psHerb As String) As Double
            Return Value("SELECT herb_stock FROM herb WHERE herb_id = @p0", psHerb)
        End Function

        Public Function Status(Optional ByVal piNo As Integer = 0) As Integer
            ' 0 reads the registration's status; any other number reads that dispense's status.
            If piNo = 0 Then Return Value("SELECT regStatus_id FROM registration WHERE reg_id = @p0", RegID)
            Return Value("SELECT regStatus_id FROM dispense WHERE dispense_id = @p0 AND dispense_no = @p1", DispID, piNo)
        End Function
    End Class

    ''' <summary>Answers every message box that opens while it lives, and counts them.</summary>
    Public Class Answer
        Implements IDisposable
        Public Count As Integer
        ''' <summary>
        ''' A Forms timer ticks from the message loop, which a modal box keeps running, so it can
        ''' answer a box while the test waits on it.
        ''' </summary>
        Private WithEvents oTimer As New Timer With {.Interval = 100, .Enabled = True}
        Private ReadOnly eResult As DialogResult

        Public Sub New(Optional ByVal peResult As DialogResult = DialogResult.OK)
            eResult = peResult
        End Sub

        Private Sub oTimer_Tick(sender As Object, e As EventArgs) Handles oTimer.Tick
            ' The forms are copied to a list first, because closing one may change OpenForms
            ' during the loop.
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If f.Modal Then
                    Count += 1
                    ' Setting DialogResult on a modal form closes it with that result.
                    f.DialogResult = eResult
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the timer ends the answering; boxes opened later stay open.
            oTimer.Dispose()
        End Sub
    End Class

End Module

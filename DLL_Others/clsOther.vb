''' <summary>
''' Helpers that the clinic's screens share: bound grid columns and the decryption of the patients'
''' names.
''' </summary>
Public Class clsOther

    ''' <summary>
    ''' Adds a text column bound to psDataPropertyName, read-only unless pbReadOnly is False. A width
    ''' of 0 keeps the grid's default width; such key columns are hidden and get a fill weight of 1.
    ''' psFormat and pAlignment set the cells' format and alignment.
    ''' </summary>
    Public Sub addColumn(ByVal pgrd As DataGridView, ByVal psHeader As String, ByVal psDataPropertyName As String, ByVal piWidth As Integer, _
                         Optional ByVal pbReadOnly As Boolean = True, Optional ByVal pbVisible As Boolean = True, Optional ByVal pbSortable As Boolean = True, _
                         Optional ByVal piFillWeight As Integer = 100, Optional ByVal psFormat As String = "", _
                         Optional ByVal pAlignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft)
        Dim col As New DataGridViewTextBoxColumn
        col.Name = psDataPropertyName
        col.HeaderText = psHeader
        col.DataPropertyName = psDataPropertyName
        If piWidth > 0 Then col.Width = piWidth
        col.ReadOnly = pbReadOnly
        col.Visible = pbVisible
        col.SortMode = If(pbSortable, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.NotSortable)
        col.FillWeight = piFillWeight
        col.DefaultCellStyle.Format = psFormat
        col.DefaultCellStyle.Alignment = pAlignment
        pgrd.AutoGenerateColumns = False
        pgrd.Columns.Add(col)
    End Sub

    ''' <summary>
    ''' Decrypts a name stored as TO_BASE64(AES_ENCRYPT(name, key)) in the database: AES-128-ECB with
    ''' PKCS7 padding, the key's bytes folded into 16 by XOR. A wrong key or a text that is no cipher
    ''' text throws.
    ''' </summary>
    Public Function AES_Decrypt(ByVal psCipherText As String, ByVal psKey As String) As String
        Dim abKey(15) As Byte
        Dim abKeyText() As Byte = Text.Encoding.UTF8.GetBytes(psKey)
        For i As Integer = 0 To abKeyText.Length - 1
            abKey(i Mod 16) = abKey(i Mod 16) Xor abKeyText(i)
        Next
        Dim abCipher() As Byte = Convert.FromBase64String(psCipherText)
        Using oAes As Aes = Aes.Create()
            oAes.Mode = CipherMode.ECB
            oAes.Padding = PaddingMode.PKCS7
            oAes.Key = abKey
            Dim abPlain() As Byte = oAes.CreateDecryptor().TransformFinalBlock(abCipher, 0, abCipher.Length)
            Return New Text.UTF8Encoding(False, True).GetString(abPlain)
        End Using
    End Function

End Class

' Edits twelve 16-bit values stored in a binary .nds file the user picks, showing each one as the
' selected index of one of twelve combo boxes. btnOpen opens the file as file number 1 in binary
' mode and leaves it open. btnLoad enables the list, and each list selection picks a fixed file
' position that Read decodes into the combo boxes and keeps in Area. btnSave_Click writes the
' combo indices back to the same bytes under Area. The calls must come in that order, because Read
' and the save both use file number 1 and the save writes to the Area set by the last Read.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox3 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox4 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox5 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox6 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox7 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox8 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox9 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox10 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox11 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox12 As System.Windows.Forms.ComboBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnLoad As System.Windows.Forms.Button

    Dim ROM As String
    ' The Start of the area that Read took its species from, for btnSave_Click.
    Dim Area As Long
    ''' <summary>
    ''' Scratch bytes for Read, one letter per slot: the byte ending in 1 holds the high byte of
    ''' that slot's value and the byte ending in 2 holds the low byte.
    ''' </summary>
    Dim A1, A2, B1, B2, C1, C2, D1, D2, E1, E2, F1, F2, G1, G2, H1, H2, I1, I2, J1, J2, K1, K2, L1, L2 As Byte
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        btnOpen.Select()
    End Sub
    ''' <summary>
    ''' Slot n (0 to 11) stores its value little-endian, with the low byte at Start + 9 + 8n and the
    ''' high byte at Start + 10 + 8n. Binary-mode FileGet counts positions from 1, so these are the
    ''' bytes at zero-based offsets Start + 8 + 8n and Start + 9 + 8n. Each Byte variable reads
    ''' exactly one byte.
    ''' </summary>
    Function Read(ByVal Start As Long)
        Area = Start
        FileGet(1, A1, Start + 10)
        FileGet(1, A2, Start + 9)
        ' The hex string puts the high byte before the low byte, and padding keeps the low byte at
        ' two digits. For example, A1 = 1 and A2 = &HA give "&H10A" = 266, and A1 = 0 gives
        ' "&H00A" = 10. The number becomes the combo's index directly, so the order of the combo's
        ' items must match the stored numbers.
        ComboBox1.SelectedIndex = CInt("&H" + Hex(A1) + Hex(A2).PadLeft(2, "0"c))
        FileGet(1, B1, Start + 18)
        FileGet(1, B2, Start + 17)
        ComboBox2.SelectedIndex = CInt("&H" + Hex(B1) + Hex(B2).PadLeft(2, "0"c))
        FileGet(1, C1, Start + 26)
        FileGet(1, C2, Start + 25)
        ComboBox3.SelectedIndex = CInt("&H" + Hex(C1) + Hex(C2).PadLeft(2, "0"c))
        FileGet(1, D1, Start + 34)
        FileGet(1, D2, Start + 33)
        ComboBox4.SelectedIndex = CInt("&H" + Hex(D1) + Hex(D2).PadLeft(2, "0"c))
        FileGet(1, E1, Start + 42)
        FileGet(1, E2, Start + 41)
        ComboBox5.SelectedIndex = CInt("&H" + Hex(E1) + Hex(E2).PadLeft(2, "0"c))
        FileGet(1, F1, Start + 50)
        FileGet(1, F2, Start + 49)
        ComboBox6.SelectedIndex = CInt("&H" + Hex(F1) + Hex(F2).PadLeft(2, "0"c))
        FileGet(1, G1, Start + 58)
        FileGet(1, G2, Start + 57)
        ComboBox7.SelectedIndex = CInt("&H" + Hex(G1) + Hex(G2).PadLeft(2, "0"c))
        FileGet(1, H1, Start + 66)
        FileGet(1, H2, Start + 65)
        ComboBox8.SelectedIndex = CInt("&H" + Hex(H1) + Hex(H2).PadLeft(2, "0"c))
        FileGet(1, I1, Start + 74)
        FileGet(1, I2, Start + 73)
        ComboBox9.SelectedIndex = CInt("&H" + Hex(I1) + Hex(I2).PadLeft(2, "0"c))
        FileGet(1, J1, Start + 82)
        FileGet(1, J2, Start + 81)
        ComboBox10.SelectedIndex = CInt("&H" + Hex(J1) + Hex(J2).PadLeft(2, "0"c))
        FileGet(1, K1, Start + 90)
        FileGet(1, K2, Start + 89)
        ComboBox11.SelectedIndex = CInt("&H" + Hex(K1) + Hex(K2).PadLeft(2, "0"c))
        FileGet(1, L1, Start + 98)
        FileGet(1, L2, Start + 97)
        ComboBox12.SelectedIndex = CInt("&H" + Hex(L1) + Hex(L2).PadLeft(2, "0"c))
    End Function
    Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        OpenFileDialog1.Filter = "*.nds|*.nds"
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.ShowDialog()
        ' FileName was cleared just before the dialog opened, so it is still empty only if the
        ' user cancelled.
        If OpenFileDialog1.FileName = "" Then
            MsgBox("No ROM selected, closing program")
            Me.Close()
        Else
            ROM = OpenFileDialog1.FileName
            ' The file stays open as number 1 for the life of the form, since Read and
            ' btnSave_Click both address it by that number and nothing here closes it.
            FileOpen(1, ROM, OpenMode.Binary)
            btnOpen.Enabled = False
            btnSave.Enabled = True
            btnLoad.Enabled = True
            btnLoad.Select()
        End If
    End Sub
    ''' <summary>
    ''' Each list entry maps to a fixed start position that is handed to Read. Most neighbouring
    ''' entries lie 424 bytes apart, for example 38944044 - 38943620 = 424.
    ''' </summary>
    Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If ListBox1.SelectedIndex = 0 Then
            Read(38943620)
        ElseIf ListBox1.SelectedIndex = 1 Then
            Read(38944044)
        ElseIf ListBox1.SelectedIndex = 2 Then
            Read(38944468)
        ElseIf ListBox1.SelectedIndex = 3 Then
            Read(38944892)
        ElseIf ListBox1.SelectedIndex = 4 Then
            Read(38945316)
        ElseIf ListBox1.SelectedIndex = 5 Then
            Read(38945740)
        ElseIf ListBox1.SelectedIndex = 6 Then
            Read(38946164)
        ElseIf ListBox1.SelectedIndex = 7 Then
            Read(38946588)
        ElseIf ListBox1.SelectedIndex = 8 Then
            Read(38947012)
        ElseIf ListBox1.SelectedIndex = 9 Then
            Read(38947436)
        ElseIf ListBox1.SelectedIndex = 10 Then
            Read(38947860)
        ElseIf ListBox1.SelectedIndex = 11 Then
            Read(38948284)
        ElseIf ListBox1.SelectedIndex = 12 Then
            Read(38948708)
        ElseIf ListBox1.SelectedIndex = 13 Then
            Read(38949132)
        ElseIf ListBox1.SelectedIndex = 14 Then
            Read(38949556)
        ElseIf ListBox1.SelectedIndex = 15 Then
            Read(38949980)
        ElseIf ListBox1.SelectedIndex = 16 Then
            ' From here on, the list order differs from the file order. Index 17 lies 424 bytes
            ' before index 16, and indices 34 and 38 to 43 point well before the positions of
            ' index 0.
            Read(38952948)
        ElseIf ListBox1.SelectedIndex = 17 Then
            Read(38952524)
        ElseIf ListBox1.SelectedIndex = 18 Then
            Read(38953372)
        ElseIf ListBox1.SelectedIndex = 19 Then
            Read(38953796)
        ElseIf ListBox1.SelectedIndex = 20 Then
            Read(38954220)
        ElseIf ListBox1.SelectedIndex = 21 Then
            Read(38954644)
        ElseIf ListBox1.SelectedIndex = 22 Then
            Read(38955068)
        ElseIf ListBox1.SelectedIndex = 23 Then
            Read(38955492)
        ElseIf ListBox1.SelectedIndex = 24 Then
            Read(38955916)
        ElseIf ListBox1.SelectedIndex = 25 Then
            Read(38956340)
        ElseIf ListBox1.SelectedIndex = 26 Then
            Read(38956764)
        ElseIf ListBox1.SelectedIndex = 27 Then
            Read(38957188)
        ElseIf ListBox1.SelectedIndex = 28 Then
            Read(38958036)
        ElseIf ListBox1.SelectedIndex = 29 Then
            Read(38958460)
        ElseIf ListBox1.SelectedIndex = 30 Then
            Read(38958884)
        ElseIf ListBox1.SelectedIndex = 31 Then
            Read(38959308)
        ElseIf ListBox1.SelectedIndex = 32 Then
            Read(38963124)
        ElseIf ListBox1.SelectedIndex = 33 Then
            Read(38959732)
        ElseIf ListBox1.SelectedIndex = 34 Then
            Read(38910124)
        ElseIf ListBox1.SelectedIndex = 35 Then
            Read(38960156)
        ElseIf ListBox1.SelectedIndex = 36 Then
            Read(38960580)
        ElseIf ListBox1.SelectedIndex = 37 Then
            Read(38963548)
        ElseIf ListBox1.SelectedIndex = 38 Then
            Read(38889348)
        ElseIf ListBox1.SelectedIndex = 39 Then
            Read(38890196)
        ElseIf ListBox1.SelectedIndex = 40 Then
            Read(38889772)
        ElseIf ListBox1.SelectedIndex = 41 Then
            Read(38911396)
        ElseIf ListBox1.SelectedIndex = 42 Then
            Read(38891892)
        ElseIf ListBox1.SelectedIndex = 43 Then
            Read(38892316)
        End If
    End Sub
    Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        ListBox1.Enabled = True
        ' Selecting index 0 raises SelectedIndexChanged, which reads the first area so the combos
        ' and Area are filled before a save.
        ListBox1.SelectedIndex = 0
        btnSave.Select()
    End Sub
    Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Writes each species back to the two bytes Read takes it from: the low byte at Area + 9,
        ' the high byte at Area + 10, and so on every 8 bytes. Before Load no area is selected and
        ' nothing is written.
        If ListBox1.SelectedIndex = -1 Then Exit Sub
        ' Listing the combos in slot order lets element i line up with slot i in Read.
        Dim Species() As System.Windows.Forms.ComboBox = {ComboBox1, ComboBox2, ComboBox3, ComboBox4, ComboBox5, ComboBox6, ComboBox7, ComboBox8, ComboBox9, ComboBox10, ComboBox11, ComboBox12}
        For i As Integer = 0 To 11
            ' The index is split back into a low byte and a high byte, the reverse of Read's
            ' decoding. For example, index 266 writes 10 at Area + 9 and 1 at Area + 10.
            FilePut(1, CByte(Species(i).SelectedIndex Mod 256), Area + 9 + 8 * i)
            FilePut(1, CByte(Species(i).SelectedIndex \ 256), Area + 10 + 8 * i)
        Next
    End Sub
End Class

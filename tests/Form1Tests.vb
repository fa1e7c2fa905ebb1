Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' Drives Form1 as a user does. Each test runs on a thread of its own, because the ROM that Open
' opens stays Visual Basic file number 1 of that thread for as long as the thread lives.
Public Class Form1Tests
    Implements IDisposable

    ' Where Form1 reads areas of the list from, by their index in it; the rest of the ROM is zero.
    Shared ReadOnly Starts As New Dictionary(Of Integer, Long) From {
        {0, 38943620}, {16, 38952948}, {17, 38952524}, {34, 38910124}, {43, 38892316}}
    ''' <summary>
    ''' Each test gets its own instance of this class, so each gets its own ROM, and the unique name
    ''' lets the constructor's FileMode.CreateNew succeed.
    ''' </summary>
    ReadOnly Rom As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".nds")
    ' The file type that the file dialog of Open offered.
    Dim Filter As String

    ' The species of slot k of an area in the test ROM: many above 255, some with a low byte
    ' below &H10.
    Shared Function Species(area As Integer, k As Integer) As Integer
        ' For example, area 0 slot 0 gives 250, area 0 slot 6 gives 256 (low byte 0), and area 43
        ' slot 11 gives 777 Mod 494 = 283. Every value stays within 0 to 493, so it can be used
        ' directly as an index into the 494 species of a box.
        Return (area * 12 + k + 250) Mod 494
    End Function

    ''' <summary>
    ''' Builds a zero-filled ROM large enough to hold every area in Starts. Each area gets twelve
    ''' 16-bit species, in the machine's byte order, 8 bytes apart after an 8-byte lead-in. For
    ''' example, slot 1 of area 16 lands at 38952948 + 16.
    ''' </summary>
    Sub New()
        Using file As New FileStream(Rom, FileMode.CreateNew)
            file.SetLength(40000000)
            For Each area In Starts
                For k = 0 To 11
                    file.Position = area.Value + 8 + 8 * k
                    file.Write(BitConverter.GetBytes(CUShort(Species(area.Key, k))), 0, 2)
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' An IOException, such as one from a ROM still held open, is ignored so that cleanup never
    ''' fails a test; the temp file is then left behind.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        Try
            File.Delete(Rom)
        Catch ex As IOException
        End Try
    End Sub

    Shared Sub OnOwnThread(test As Action)
        Dim failure As Exception = Nothing
        ' The test's exception is stored rather than thrown, because an exception escaping a
        ' thread would not reach xUnit.
        Dim thread As New Thread(Sub()
                                     Try
                                         test()
                                     Catch ex As Exception
                                         failure = ex
                                     End Try
                                 End Sub)
        thread.Start()
        ' Join waits for the test to finish, so the failure is read only after the thread has set
        ' it.
        thread.Join()
        ' ExceptionDispatchInfo rethrows the failure with its original stack trace.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ' Mono's file dialog and message box are managed forms: a timer started before the click
    ' that shows one ticks inside its modal loop, and answers it there.
    Shared Sub WhenDialogOpens(answer As Action(Of Form))
        ' The timer polls every 50 ms and ignores ticks until a modal form exists.
        Dim timer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                                   If dialog Is Nothing Then Return
                                   ' The timer is disposed before answer runs, because answer may
                                   ' click into another modal loop; without this the timer would
                                   ' fire again and answer a second dialog.
                                   timer.Dispose()
                                   answer(dialog)
                               End Sub
        timer.Start()
    End Sub

    Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        ' Flattens the control tree depth first, each parent before its children, so controls
        ' nested in panels of the dialogs are found.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Shared Sub Click(parent As Control, text As String)
        ' Matching by Text or Name lets one helper press dialog buttons by caption and Form1
        ' buttons by name. First throws if no button matches.
        AllControls(parent).OfType(Of Button).First(Function(b) b.Text = text OrElse b.Name = text).PerformClick()
    End Sub

    Shared Function Box(form As Form, k As Integer) As ComboBox
        Return CType(form.Controls("ComboBox" & k), ComboBox)
    End Function

    Shared Function Areas(form As Form) As ListBox
        Return CType(form.Controls("ListBox1"), ListBox)
    End Function

    Shared Function Start() As Form
        ' Show, unlike ShowDialog, returns at once. After that, clicks run synchronously on this
        ' thread, and the only message loops are the dialogs' modal loops.
        Dim form As New WEEDP.Form1
        form.Show()
        Return form
    End Function

    Sub Open(form As Form)
        ' The answer is armed before btnOpen is clicked, because the click blocks inside the file
        ' dialog's loop until the dialog is answered.
        WhenDialogOpens(Sub(dialog)
                            ' The drop-down list is the file type box; the editable combo is the
                            ' file name box that receives the ROM path.
                            Filter = AllControls(dialog).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDownList).Text
                            AllControls(dialog).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Rom
                            Click(dialog, "Open")
                        End Sub)
        Click(form, "btnOpen")
    End Sub

    Shared Function Made(area As Integer) As Integer()
        Return Enumerable.Range(0, 12).Select(Function(k) Species(area, k)).ToArray()
    End Function

    Shared Function Shown(form As Form) As Integer()
        ' Each box's SelectedIndex is compared with species numbers, which holds because item n of
        ' a box is species n.
        Return Enumerable.Range(1, 12).Select(Function(k) Box(form, k).SelectedIndex).ToArray()
    End Function

    <Fact>
    Sub StartListsAreasAndSpeciesWithOnlyOpenEnabled()
        OnOwnThread(Sub()
                        Dim form = Start()
                        Assert.Equal("Wild Encounter Editor DP", form.Text)
                        ' 44 areas, matching the highest area index 43 used in Starts.
                        Assert.Equal(44, Areas(form).Items.Count)
                        Assert.False(Areas(form).Enabled)
                        For k = 1 To 12
                            Assert.Equal(494, Box(form, k).Items.Count)
                        Next
                        Assert.True(form.Controls("btnOpen").Enabled)
                        Assert.Same(form.Controls("btnOpen"), form.ActiveControl)
                        Assert.False(form.Controls("btnLoad").Enabled)
                        Assert.False(form.Controls("btnSave").Enabled)
                    End Sub)
    End Sub

    <Fact>
    Sub OpenOpensTheChosenRomAndEnablesLoadAndSave()
        OnOwnThread(Sub()
                        Dim form = Start()
                        Open(form)
                        Assert.Equal("*.nds", Filter)
                        ' Form1 keeps the ROM open after Open, so opening it again for reading
                        ' fails.
                        Assert.Throws(Of IOException)(Sub() File.OpenRead(Rom).Dispose())
                        Assert.False(form.Controls("btnOpen").Enabled)
                        Assert.True(form.Controls("btnLoad").Enabled)
                        Assert.True(form.Controls("btnSave").Enabled)
                        Assert.Same(form.Controls("btnLoad"), form.ActiveControl)
                    End Sub)
    End Sub

    <Fact>
    Sub CancellingOpenSaysNoRomWasSelectedAndCloses()
        OnOwnThread(Sub()
                        Dim form = Start(), message As String = Nothing
                        WhenDialogOpens(Sub(dialog)
                                            ' The inner answer is armed before Cancel is pressed,
                                            ' because Form1 reacts to Cancel by showing a message
                                            ' box, and that box blocks inside the Cancel click.
                                            WhenDialogOpens(Sub(box)
                                                                ' Mono's message box keeps its text in a non-public
                                                                ' field, read here by reflection.
                                                                message = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                                                Click(box, "OK")
                                                            End Sub)
                                            Click(dialog, "Cancel")
                                        End Sub)
                        Click(form, "btnOpen")
                        Assert.Equal("No ROM selected, closing program", message)
                        ' Pressing OK lets Form1 close itself.
                        Assert.True(form.IsDisposed)
                    End Sub)
    End Sub

    <Fact>
    Sub LoadShowsTheFirstAreaFromTheRom()
        OnOwnThread(Sub()
                        Dim form = Start()
                        Open(form)
                        Click(form, "btnLoad")
                        Assert.True(Areas(form).Enabled)
                        Assert.Equal("Lake Verity", Areas(form).SelectedItem)
                        ' Made(0) is species 250 through 261.
                        Assert.Equal(Made(0), Shown(form))
                        Assert.Same(form.Controls("btnSave"), form.ActiveControl)
                    End Sub)
    End Sub

    <Fact>
    Sub ChoosingAnAreaShowsItsSpeciesFromTheRom()
        OnOwnThread(Sub()
                        Dim form = Start()
                        Open(form)
                        Click(form, "btnLoad")
                        ' Setting SelectedIndex raises the change event, which makes Form1 read
                        ' that area from the ROM.
                        Areas(form).SelectedIndex = 34
                        Assert.Equal(Made(34), Shown(form))
                        Areas(form).SelectedIndex = 43
                        Assert.Equal("Mt. Coronet", Areas(form).SelectedItem)
                        Assert.Equal(Made(43), Shown(form))
                    End Sub)
    End Sub

    <Fact>
    Sub SaveWritesTheChosenSpeciesOfTheSelectedArea()
        OnOwnThread(Sub()
                        Dim form = Start()
                        Open(form)
                        Click(form, "btnLoad")
                        Areas(form).SelectedIndex = 16
                        ' Species 300 needs both bytes, and 7 has a low byte below &H10.
                        Box(form, 1).SelectedIndex = 300
                        Box(form, 12).SelectedIndex = 7
                        Click(form, "btnSave")
                        ' Moving to area 17 and back forces area 16 to be reread from the ROM, so
                        ' the boxes show what was written rather than what was picked.
                        Areas(form).SelectedIndex = 17
                        Assert.Equal(Made(17), Shown(form))
                        Areas(form).SelectedIndex = 16
                        Dim saved = Made(16)
                        saved(0) = 300
                        saved(11) = 7
                        Assert.Equal(saved, Shown(form))
                    End Sub)
    End Sub

    <Fact>
    Sub SaveBeforeLoadWritesNothing()
        OnOwnThread(Sub()
                        Dim form = Start()
                        Open(form)
                        ' With nothing loaded, Save must leave the ROM as it was, which the later
                        ' Load confirms.
                        Click(form, "btnSave")
                        Click(form, "btnLoad")
                        Assert.Equal(Made(0), Shown(form))
                    End Sub)
    End Sub
End Class

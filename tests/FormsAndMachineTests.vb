Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports ObvaRix.Misc
Imports ObvaRix.Windows
Imports Xunit

Public Class FormsAndMachineTests

    <Fact>
    Public Sub MachineFacts()
        Dim mb As Decimal = MachineRam(Mem.MB)
        Assert.True(mb > 0)
        Assert.Equal(mb * 1024, MachineRam(Mem.KB))
        Assert.Equal(mb / 1024, MachineRam())
        Assert.Equal(MachineRam(Mem.BYTE) * 8, MachineRam(Mem.BIT))

        Assert.Equal("MachineFacts", CurrentMethod())
        Assert.Equal("", CurrentMethod(10000))
    End Sub

    <Fact>
    Public Sub LoadImage_ReadsAFileOrGivesNothing()
        Dim png As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".png")
        Using bmp As New Bitmap(3, 2)
            bmp.Save(png, ImageFormat.Png)
        End Using
        Using img As Image = LoadImage(png)
            Assert.Equal(New Size(3, 2), img.Size)
        End Using
        Assert.Null(LoadImage(png & ".missing"))
    End Sub

    <Fact>
    Public Sub GridColumnHelpers()
        Dim dt As New DataTable()
        dt.Columns.Add("Item")
        dt.Columns.Add("Qty", GetType(Integer))
        Using form As New Form()
            Dim grid As New DataGridView()
            form.Controls.Add(grid)
            grid.DataSource = dt
            Assert.Equal(2, grid.Columns.Count)
            grid.Columns(0).Name = "renamed"
            grid.Columns.Add("unbound", "Unbound")

            Misc.Refresh(grid.Columns)
            Assert.Equal({"Item", "Qty", ""}, grid.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.Name))
            NotSortable(grid.Columns)
            Assert.All(grid.Columns.Cast(Of DataGridViewColumn), Sub(c) Assert.Equal(DataGridViewColumnSortMode.NotSortable, c.SortMode))
            SortAutomatic(grid.Columns)
            Assert.All(grid.Columns.Cast(Of DataGridViewColumn), Sub(c) Assert.Equal(DataGridViewColumnSortMode.Automatic, c.SortMode))
            SortProgrammatic(grid.Columns)
            Assert.All(grid.Columns.Cast(Of DataGridViewColumn), Sub(c) Assert.Equal(DataGridViewColumnSortMode.Programmatic, c.SortMode))
        End Using
    End Sub

    Private Class KeyBox
        Inherits TextBox
        Public Function Press(c As Char) As Boolean
            Dim e As New KeyPressEventArgs(c)
            OnKeyPress(e)
            Return e.Handled
        End Function
    End Class

    <Fact>
    Public Sub Controls_CollectsExactTypeDepthFirst()
        Using form As New Form()
            Dim a As New TextBox(), b As New TextBox(), c As New TextBox()
            Dim panel As New Panel()
            form.Controls.Add(a)
            form.Controls.Add(panel)
            panel.Controls.Add(b)
            panel.Controls.Add(New KeyBox())
            form.Controls.Add(c)
            Assert.Equal({a, b, c}, Misc.Controls(Of TextBox)(form))
            Assert.Null(Misc.Controls(Of TextBox)(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub OpenForms_FoundAndClosedByName()
        Dim first As New Form With {.Name = "Orders"}
        Dim second As New Form With {.Name = "Orders"}
        Dim other As New Form With {.Name = "Other"}
        Assert.False(IsFormOpen(first))
        first.Show()
        second.Show()
        other.Show()
        Assert.True(IsFormOpen(first))
        Assert.Same(first, GetOpenForm(New Form With {.Name = "Orders"}))
        Assert.True(CloseForm(New Form With {.Name = "Orders"}))
        Assert.False(IsFormOpen(first))
        Assert.False(IsFormOpen(second))
        Assert.True(IsFormOpen(other))
        Assert.Null(GetOpenForm(first))
        Assert.False(CloseForm(first))

        ' A form that cancels its closing stays open, and CloseForm tries it only once.
        Dim tries As Integer = 0
        AddHandler other.FormClosing, Sub(sender, e)
                                          tries += 1
                                          e.Cancel = (tries = 1)
                                      End Sub
        Assert.True(CloseForm(other))
        Assert.Equal(1, tries)
        Assert.True(IsFormOpen(other))
        other.Close()

        Dim sw As Stopwatch = Stopwatch.StartNew()
        Wait(other, 1)
        Assert.True(sw.ElapsedMilliseconds >= 1000)
    End Sub

    <Fact>
    Public Sub IsNumerical_BlocksAllButDigitsControlKeysAndOneDot()
        Dim box As New KeyBox()
        IsNumerical(box, True)
        IsNumerical(box, True)
        Assert.False(box.Press("5"c))
        Assert.False(box.Press(ChrW(8)))
        Assert.False(box.Press("."c))
        Assert.True(box.Press("a"c))
        box.Text = "3.5"
        Assert.True(box.Press("."c))
        IsNumerical(box, False)
        Assert.False(box.Press("a"c))
    End Sub

End Class

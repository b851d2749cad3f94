' Stand-in for SAP GUI Scripting (the SAPFEWSELib type library that comes with SAP GUI for
' Windows), which can't run here. It holds one connection with one session, whose main window
' wnd[0] shows the controls of a plain screen file (stubs/screen.txt is a sample):
'   table ID WIDTH ROWS          a table control (TypeAsNumber 80)
'   grid ID WIDTH ROWS FROZEN    a grid control (TypeAsNumber 122)
'   field ID TEXT                a text field (TypeAsNumber 31)
' WIDTH is in characters, ROWS the rows that a page shows, FROZEN the count of frozen grid
' columns. A table or grid line is followed by a line of its columns as NAME:WIDTH, with a * after
' a fixed table column, then by one line a data row, cells split by |. Lines that start with #
' are comments. The window's hard copy draws each control as it is scrolled now.
Namespace SAPFEWSELib

    ''' <summary>What GetObject("SAPGUI") gives: SAP GUI with the screen file's window open.</summary>
    Public Class SapGuiObject

        Private ReadOnly engine As New GuiApplication()

        Friend Sub New(ScreenFile As String)
            Dim connection As New GuiConnection()
            connection.Children.Add(New GuiSession(New GuiMainWindow(ScreenFile)))
            engine.Children.Add(connection)
        End Sub

        Public Function GetScriptingEngine() As GuiApplication
            Return engine
        End Function

    End Class

    Public Class GuiApplication
        Public ReadOnly Children As New List(Of GuiConnection)
    End Class

    Public Class GuiConnection
        Public ReadOnly Children As New List(Of GuiSession)
    End Class

    Public Class GuiSession

        Public ReadOnly Id As String = "/app/con[0]/ses[0]"
        Private ReadOnly window As GuiMainWindow

        Friend Sub New(Window As GuiMainWindow)
            Me.window = Window
        End Sub

        ''' <summary>
        ''' Finds a control by its ID from the session ("wnd[0]/usr/tblX") or by its absolute ID
        ''' ("/app/con[0]/ses[0]/wnd[0]/usr/tblX"). The same ID always gives the same object.
        ''' </summary>
        Public Function findById(Id As String) As Object
            If Id.StartsWith(Me.Id & "/") Then Id = Id.Substring(Me.Id.Length + 1)
            If Id = window.Id Then Return window
            For Each control In window.Controls
                If control.Id = Id Then Return control
            Next
            Throw New ArgumentException("The control could not be found by id: " & Id)
        End Function

    End Class

    Public Class GuiMainWindow

        Public ReadOnly Id As String = "wnd[0]"
        Public ReadOnly TypeAsNumber As Integer = 21
        Friend ReadOnly Controls As New List(Of GuiControl)
        Friend Focus As GuiControl

        Friend Sub New(ScreenFile As String)
            Dim blocks As New List(Of List(Of String))
            For Each line In IO.File.ReadAllLines(ScreenFile)
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                If line.StartsWith("table ") OrElse line.StartsWith("grid ") OrElse line.StartsWith("field ") Then
                    blocks.Add(New List(Of String))
                End If
                blocks.Last().Add(line)
            Next
            For Each block In blocks
                Dim words = block(0).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Select Case words(0)
                    Case "table"
                        Controls.Add(New GuiTableControl(Me, words(1), CInt(words(2)), CInt(words(3)), block))
                    Case "grid"
                        Controls.Add(New GuiGridView(Me, words(1), CInt(words(2)), CInt(words(3)), CInt(words(4)), block))
                    Case "field"
                        Controls.Add(New GuiTextField(Me, words(1), String.Join(" ", words.Skip(2))))
                End Select
            Next
        End Sub

        ''' <summary>The window as a picture; ImageType 2 asks for a PNG, the one type drawn here.</summary>
        Public Function HardCopyToMemory(ImageType As Integer) As Byte()
            Dim lines As New List(Of String) From {Id}
            For Each control In Controls
                lines.Add("")
                lines.Add(If(control Is Focus, "> ", "  ") & control.Id)
                lines.AddRange(control.Picture())
            Next
            Dim text = String.Join(vbLf, lines)
            Using font As New Font(FontFamily.GenericMonospace, 12, GraphicsUnit.Pixel)
                Dim size As SizeF
                Using probe As New Bitmap(1, 1), g = Graphics.FromImage(probe)
                    size = g.MeasureString(text, font)
                End Using
                Using image As New Bitmap(CInt(size.Width) + 20, CInt(size.Height) + 20), g = Graphics.FromImage(image), png As New IO.MemoryStream()
                    g.Clear(Color.White)
                    g.DrawString(text, font, Brushes.Black, 10, 10)
                    image.Save(png, Imaging.ImageFormat.Png)
                    Return png.ToArray()
                End Using
            End Using
        End Function

    End Class

    Public MustInherit Class GuiControl

        Public ReadOnly Id As String
        Public ReadOnly TypeAsNumber As Integer
        Protected ReadOnly Window As GuiMainWindow

        Protected Sub New(Window As GuiMainWindow, Id As String, TypeAsNumber As Integer)
            Me.Window = Window
            Me.Id = Id
            Me.TypeAsNumber = TypeAsNumber
        End Sub

        ''' <summary>The lines of text that the control shows now.</summary>
        Friend MustOverride Function Picture() As List(Of String)

        ''' <summary>A cell WIDTH characters wide: its text, cut to fit, then the column border.</summary>
        Protected Shared Function Cell(Text As String, Width As Integer) As String
            Return Left(Text, Width - 1).PadRight(Width - 1) & "|"
        End Function

        ''' <summary>The columns of the line that follows the control's line.</summary>
        Protected Shared Function ReadColumns(Block As List(Of String)) As List(Of GuiTableColumn)
            Return Block(1).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(spec) New GuiTableColumn(spec)).ToList()
        End Function

        ''' <summary>
        ''' The frozen columns, then the others in turn while they fit in the room left. The first
        ''' of the others shows even when it alone is wider than that room.
        ''' </summary>
        Protected Shared Function Fitting(Frozen As IEnumerable(Of GuiTableColumn), Others As IEnumerable(Of GuiTableColumn), Room As Integer) As List(Of GuiTableColumn)
            Dim shown = Frozen.ToList()
            Dim frozenCount = shown.Count
            Dim used = shown.Sum(Function(c) c.Width)
            For Each column In Others
                used += column.Width
                If used > Room AndAlso shown.Count > frozenCount Then Exit For
                shown.Add(column)
            Next
            Return shown
        End Function

        ''' <summary>The data rows that follow the columns line, one cell a column.</summary>
        Protected Shared Function ReadRows(Block As List(Of String), ColumnCount As Integer) As List(Of String())
            Return Block.Skip(2).Select(Function(line)
                                            Dim cells = line.Split("|"c)
                                            ReDim Preserve cells(ColumnCount - 1)
                                            Return cells
                                        End Function).ToList()
        End Function

    End Class

    Public Class GuiTextField
        Inherits GuiControl

        Private ReadOnly text As String

        Friend Sub New(Window As GuiMainWindow, Id As String, Text As String)
            MyBase.New(Window, Id, 31)
            Me.text = Text
        End Sub

        Friend Overrides Function Picture() As List(Of String)
            Return New List(Of String) From {"[" & text & "]"}
        End Function

    End Class

    Public Class GuiTableColumn

        Public ReadOnly Title As String
        Public ReadOnly Width As Integer
        Public ReadOnly Fixed As Boolean

        ''' <summary>A column as the screen file gives it: NAME:WIDTH, with a * when fixed.</summary>
        Friend Sub New(Spec As String)
            Fixed = Spec.EndsWith("*")
            Title = Spec.Split(":"c)(0)
            Width = CInt(Spec.Split(":"c)(1).TrimEnd("*"c))
        End Sub

    End Class

    Public Class GuiScrollbar

        Public ReadOnly Maximum As Integer
        Public PageSize As Integer
        Private value As Integer

        Friend Sub New(Maximum As Integer)
            Me.Maximum = Maximum
        End Sub

        ''' <summary>Set outside 0..Maximum, it is held at the nearer end.</summary>
        Public Property Position As Integer
            Get
                Return value
            End Get
            Set(Position As Integer)
                value = Math.Max(0, Math.Min(Position, Maximum))
            End Set
        End Property

    End Class

    Public Class GuiTableControl
        Inherits GuiControl

        Public ReadOnly CharWidth As Integer
        Public ReadOnly Columns As List(Of GuiTableColumn)
        ''' <summary>Position is the first row shown, PageSize the rows a page shows.</summary>
        Public ReadOnly VerticalScrollbar As GuiScrollbar
        ''' <summary>Position is the first column shown among the columns that are not fixed.</summary>
        Public ReadOnly HorizontalScrollbar As GuiScrollbar
        Private ReadOnly rows As List(Of String())

        Friend Sub New(Window As GuiMainWindow, Id As String, Width As Integer, PageRows As Integer, Block As List(Of String))
            MyBase.New(Window, Id, 80)
            CharWidth = Width
            Columns = ReadColumns(Block)
            rows = ReadRows(Block, Columns.Count)
            VerticalScrollbar = New GuiScrollbar(rows.Count - 1) With {.PageSize = PageRows}
            HorizontalScrollbar = New GuiScrollbar(Columns.Where(Function(c) Not c.Fixed).Count() - 1)
        End Sub

        Public Sub SetFocus()
            Window.Focus = Me
        End Sub

        ''' <summary>
        ''' The fixed columns, then the others from the horizontal position while they fit in
        ''' CharWidth beside the 13 characters of row header.
        ''' </summary>
        Private Function VisibleColumns() As List(Of GuiTableColumn)
            Return Fitting(Columns.Where(Function(c) c.Fixed), Columns.Where(Function(c) Not c.Fixed).Skip(HorizontalScrollbar.Position), CharWidth - 13)
        End Function

        Friend Overrides Function Picture() As List(Of String)
            Dim shown = VisibleColumns()
            Dim lines As New List(Of String) From {Cell("", 13) & String.Concat(shown.Select(Function(c) Cell(c.Title, c.Width)))}
            For row = VerticalScrollbar.Position To VerticalScrollbar.Position + VerticalScrollbar.PageSize - 1
                Dim line = Cell(If(row < rows.Count, CStr(row + 1), ""), 13)
                For Each column In shown
                    line &= Cell(If(row < rows.Count, rows(row)(Columns.IndexOf(column)), ""), column.Width)
                Next
                lines.Add(line)
            Next
            Return lines
        End Function

    End Class

    Public Class GuiGridView
        Inherits GuiControl

        ''' <summary>The column names in display order, frozen ones first.</summary>
        Public ReadOnly ColumnOrder As List(Of String)
        Public ReadOnly FrozenColumnCount As Integer
        Public ReadOnly VisibleRowCount As Integer
        Private ReadOnly width As Integer
        Private ReadOnly columns As List(Of GuiTableColumn)
        Private ReadOnly rows As List(Of String())
        Private firstRow As Integer
        Private firstColumn As Integer

        Friend Sub New(Window As GuiMainWindow, Id As String, Width As Integer, PageRows As Integer, Frozen As Integer, Block As List(Of String))
            MyBase.New(Window, Id, 122)
            Me.width = Width
            VisibleRowCount = PageRows
            FrozenColumnCount = Frozen
            firstColumn = Frozen
            columns = ReadColumns(Block)
            ColumnOrder = columns.Select(Function(c) c.Title).ToList()
            rows = ReadRows(Block, columns.Count)
        End Sub

        Public ReadOnly Property RowCount As Integer
            Get
                Return rows.Count
            End Get
        End Property

        ''' <summary>The leftmost column shown that is not frozen.</summary>
        Public ReadOnly Property FirstVisibleColumn As String
            Get
                Return ColumnOrder(firstColumn)
            End Get
        End Property

        ''' <summary>
        ''' Moves the current cell, scrolling no further than needed to show it. Frozen columns
        ''' always show and never scroll.
        ''' </summary>
        Public Sub SetCurrentCell(Row As Integer, Column As String)
            Dim index = ColumnOrder.IndexOf(Column)
            If Row < 0 OrElse Row >= rows.Count OrElse index < 0 Then
                Throw New ArgumentException("The cell is out of range: " & Row & ", " & Column)
            End If
            If Row < firstRow Then firstRow = Row
            If Row >= firstRow + VisibleRowCount Then firstRow = Row - VisibleRowCount + 1
            If index >= FrozenColumnCount Then
                If index < firstColumn Then firstColumn = index
                Do While firstColumn < index AndAlso Not VisibleColumns().Contains(columns(index))
                    firstColumn += 1
                Loop
            End If
        End Sub

        ''' <summary>The frozen columns, then the others from the first one shown while they fit.</summary>
        Private Function VisibleColumns() As List(Of GuiTableColumn)
            Return Fitting(columns.Take(FrozenColumnCount), columns.Skip(firstColumn), width)
        End Function

        Friend Overrides Function Picture() As List(Of String)
            Dim shown = VisibleColumns()
            Dim lines As New List(Of String) From {String.Concat(shown.Select(Function(c) Cell(c.Title, c.Width)))}
            For Each cells In rows.Skip(firstRow).Take(VisibleRowCount)
                lines.Add(String.Concat(shown.Select(Function(c) Cell(cells(columns.IndexOf(c)), c.Width))))
            Next
            Return lines
        End Function

    End Class

End Namespace

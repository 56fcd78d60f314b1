' Stand-in for Visual WebGUI (Gizmox.WebGUI.Forms): the DataGridView of the in-memory control
' model (rows of cell values with a Tag), its column and style types, and its enums.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing

Namespace Gizmox.WebGUI.Forms

    Public Enum DataGridViewAutoSizeColumnsMode
        None
        AllCells
        DisplayedCells
        Fill
    End Enum

    Public Enum DataGridViewAutoSizeColumnMode
        NotSet
        None
        AllCells
        DisplayedCells
        Fill
    End Enum

    Public Enum DataGridViewContentAlignment
        NotSet
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        MiddleCenter
        MiddleRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

    Public Enum DataGridViewTriState
        NotSet
        [True]
        [False]
    End Enum

    Public Enum DataGridViewCellBorderStyle
        None
        [Single]
    End Enum

    Public Enum DataGridViewSelectionMode
        CellSelect
        FullRowSelect
        FullColumnSelect
    End Enum

    Public Enum DataGridViewColumnSortMode
        NotSortable
        Automatic
        Programmatic
    End Enum

    Public Class DataGridViewCellStyle
        Public Property Alignment As DataGridViewContentAlignment
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property Font As Font
        Public Property FormatProvider As IFormatProvider
        Public Property SelectionBackColor As Color
        Public Property SelectionForeColor As Color
        Public Property WrapMode As DataGridViewTriState
    End Class

    Public Class DataGridViewColumnHeaderCell
    End Class

    Public Class DataGridViewColumn
        Public Property Name As String = ""
        Public Property HeaderText As String = ""
        Public Property Width As Integer = 100
        Public Property MinimumWidth As Integer
        Public Property [ReadOnly] As Boolean
        Public Property Visible As Boolean = True
        Public Property AutoSizeMode As DataGridViewAutoSizeColumnMode
        Public Property DefaultCellStyle As New DataGridViewCellStyle
        Public Property DefaultHeaderCellType As Type
        Public Property Resizable As DataGridViewTriState
        Public Property SortMode As DataGridViewColumnSortMode
    End Class

    Public Class DataGridViewTextBoxColumn
        Inherits DataGridViewColumn
    End Class

    Public Class DataGridViewImageColumn
        Inherits DataGridViewColumn
    End Class

    Public Class DataGridViewCell
        Public Property Value As Object
    End Class

    Public Class DataGridViewRow
        Public ReadOnly Property Cells As New List(Of DataGridViewCell)
        Public Property Tag As Object
        Public Property DefaultCellStyle As New DataGridViewCellStyle
    End Class

    Public Class DataGridViewCellEventArgs
        Inherits EventArgs

        Public ReadOnly Property ColumnIndex As Integer
        Public ReadOnly Property RowIndex As Integer

        Public Sub New(columnIndex As Integer, rowIndex As Integer)
            Me.ColumnIndex = columnIndex
            Me.RowIndex = rowIndex
        End Sub
    End Class

    Public Delegate Sub DataGridViewCellEventHandler(sender As Object, e As DataGridViewCellEventArgs)

    Public Class DataGridView
        Inherits Control
        Implements ISupportInitialize

        Public ReadOnly Property Columns As New ColumnCollection
        Public ReadOnly Property Rows As New RowCollection(Me)
        Public ReadOnly Property RowTemplate As New DataGridViewRow
        Public Property AllowUserToAddRows As Boolean
        Public Property AllowUserToDeleteRows As Boolean
        Public Property AllowUserToResizeColumns As Boolean
        Public Property AllowUserToResizeRows As Boolean
        Public Property AutoSizeColumnsMode As DataGridViewAutoSizeColumnsMode
        Public Property BackgroundColor As Color
        Public Property CellBorderStyle As DataGridViewCellBorderStyle
        Public Property AlternatingRowsDefaultCellStyle As DataGridViewCellStyle
        Public Property ColumnHeadersDefaultCellStyle As DataGridViewCellStyle
        Public Property RowHeadersDefaultCellStyle As DataGridViewCellStyle
        Public Property RowsDefaultCellStyle As DataGridViewCellStyle
        Public Property ColumnHeadersHeight As Integer
        Public Property RowHeadersVisible As Boolean = True
        Public Property RowHeadersWidth As Integer
        Public Property ItemsPerPage As Integer
        Public Property ScrollBars As ScrollBars
        Public Property SelectionMode As DataGridViewSelectionMode

        Public Event CellContentDoubleClick As DataGridViewCellEventHandler
        Public Event CellEndEdit As DataGridViewCellEventHandler

        ''' <summary>The row added last, Nothing when there is none.</summary>
        Public ReadOnly Property LastRow As DataGridViewRow
            Get
                Return If(Rows.Count = 0, Nothing, Rows(Rows.Count - 1))
            End Get
        End Property

        ''' <summary>User act: double-clicks the content of a cell (row -1 is the header).</summary>
        Public Sub PerformCellContentDoubleClick(rowIndex As Integer, Optional columnIndex As Integer = 0)
            If Enabled Then RaiseEvent CellContentDoubleClick(Me, New DataGridViewCellEventArgs(columnIndex, rowIndex))
        End Sub

        ''' <summary>
        ''' BeginInit and EndInit do nothing in this stub, so properties set between them take
        ''' effect at once.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Class ColumnCollection
            Inherits Collection(Of DataGridViewColumn)

            Public Sub AddRange(columns() As DataGridViewColumn)
                For Each c In columns
                    Add(c)
                Next
            End Sub
        End Class

        Public Class RowCollection
            Inherits Collection(Of DataGridViewRow)

            Private ReadOnly _owner As DataGridView

            Public Sub New(owner As DataGridView)
                _owner = owner
            End Sub

            ''' <summary>Adds a row with one cell per column, filled from the values in order; returns its index.</summary>
            Public Overloads Function Add(ParamArray values() As Object) As Integer
                Dim row As New DataGridViewRow
                ' This stub makes one cell for each value and one for each column, so a grid with
                ' no columns still takes a row of the given values, whereas the library throws
                ' InvalidOperationException when rows are added before any column exists.
                For i = 0 To Math.Max(values.Length, _owner.Columns.Count) - 1
                    row.Cells.Add(New DataGridViewCell With {.Value = If(i < values.Length, values(i), Nothing)})
                Next
                Add(row)
                Return Count - 1
            End Function
        End Class
    End Class

End Namespace

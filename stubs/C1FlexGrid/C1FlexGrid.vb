' Stand-in for ComponentOne's WinForms grid C1.Win.C1FlexGrid, which no package registry serves.
' It holds sizes, cell values, column visibility, width and alignment and merged ranges, with only
' the members GarviLin.UniLibrary's ExportToExcel calls and those a caller needs to fill a grid.
' It draws nothing. The project's root namespace is C1.Win.C1FlexGrid.
Public Enum TextAlignEnum
    GeneralCenter
    CenterCenter
End Enum

Public Class RowCol
    Public Property Visible As Boolean = True
    Public Property TextAlign As TextAlignEnum = TextAlignEnum.GeneralCenter
    Public Property WidthDisplay As Integer = 100
End Class

Public Class RowColCollection
    Private ReadOnly mItems As New System.Collections.Generic.List(Of RowCol)
    Public Property Fixed As Integer

    Public Property Count As Integer
        Get
            Return mItems.Count
        End Get
        Set(ByVal value As Integer)
            While mItems.Count < value
                mItems.Add(New RowCol)
            End While
            If mItems.Count > value Then mItems.RemoveRange(value, mItems.Count - value)
        End Set
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As RowCol
        Get
            Return mItems(index)
        End Get
    End Property
End Class

Public Class CellRange
    Public Property TopRow As Integer
    Public Property LeftCol As Integer
    Public Property BottomRow As Integer
    Public Property RightCol As Integer

    Public Function Contains(ByVal row As Integer, ByVal col As Integer) As Boolean
        Return row >= TopRow AndAlso row <= BottomRow AndAlso col >= LeftCol AndAlso col <= RightCol
    End Function
End Class

Public Class C1FlexGrid
    Inherits System.Windows.Forms.Control

    Private ReadOnly mCells As New System.Collections.Generic.Dictionary(Of String, Object)
    Public ReadOnly Property Rows As New RowColCollection
    Public ReadOnly Property Cols As New RowColCollection
    ''' <summary>Ranges of cells shown as one; GetMergedRange looks a cell up in them.</summary>
    Public ReadOnly Property MergedRanges As New System.Collections.Generic.List(Of CellRange)

    Default Public Property Item(ByVal row As Integer, ByVal col As Integer) As Object
        Get
            Dim value As Object = Nothing
            mCells.TryGetValue(row & "," & col, value)
            Return value
        End Get
        Set(ByVal value As Object)
            mCells(row & "," & col) = value
        End Set
    End Property

    Public Function GetCellRange(ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer) As CellRange
        Return New CellRange With {.TopRow = row1, .LeftCol = col1, .BottomRow = row2, .RightCol = col2}
    End Function

    ''' <summary>The merged range holding the cell, or the cell alone.</summary>
    Public Function GetMergedRange(ByVal row As Integer, ByVal col As Integer) As CellRange
        For Each rg As CellRange In MergedRanges
            If rg.Contains(row, col) Then Return rg
        Next
        Return GetCellRange(row, col, row, col)
    End Function
End Class

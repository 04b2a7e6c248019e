''' <summary>
''' The grid is stored by column, with one ArrayList per column holding every row. Row count is read
''' from column 0, so all columns must keep equal lengths.
''' </summary>
Public Class clsSearchGrid
    Implements IDisposable
    'this class is used to store a point to the next handler
    Private prvtArrGrid() As ArrayList

    ''' <summary>
    ''' This constructor leaves the grid Nothing, so every other member fails until a sized grid is
    ''' used.
    ''' </summary>
    Public Sub New()
        'do nothing
    End Sub

    Public Sub New(ByVal intRows As Integer, ByVal intColumns As Integer)
        Try
            'fill in the grid
            ReDim prvtArrGrid(intColumns)
            For intColumnIndex As Integer = 0 To intColumns
                prvtArrGrid(intColumnIndex) = New ArrayList
                For intRowIndex As Integer = 0 To intRows
                    prvtArrGrid(intColumnIndex).Add(Nothing)
                Next
            Next
        Catch exp As Exception
            Throw New Exception("Search Grid New Error - " & Err.Description)
        End Try
    End Sub

    Public Sub AddRow()
        Try
            'add a row to all the columns
            For intCInd As Integer = 0 To prvtArrGrid.GetUpperBound(0)
                prvtArrGrid(intCInd).Add(Nothing)
            Next
        Catch exp As Exception
            Throw New Exception("Search Grid Add Row Error - " & Err.Description)
        End Try
    End Sub

    Public Sub AddRow(ByVal intRows As Integer)
        Try
            'add intRows number of rows
            For intRInd As Integer = 1 To intRows
                'add 1 row to each column
                For intCInd As Integer = 0 To prvtArrGrid.GetUpperBound(0)
                    prvtArrGrid(intCInd).Add(Nothing)
                Next
            Next
        Catch exp As Exception
            Throw New Exception("Search Grid Add Row() Error - " & Err.Description)
        End Try
    End Sub

    Public Sub AddColumn()
        Try
            'make a new column on the end of the array
            ReDim Preserve prvtArrGrid(prvtArrGrid.GetUpperBound(0) + 1)
            prvtArrGrid(prvtArrGrid.GetUpperBound(0)) = New ArrayList
            'fill in the rows
            For intRInd As Integer = 0 To prvtArrGrid(0).Count - 1
                prvtArrGrid(prvtArrGrid.GetUpperBound(0)).Add(Nothing)
            Next
        Catch exp As Exception
            Throw New Exception("Search Grid Add Column Error - " & Err.Description)
        End Try
    End Sub

    Public Sub RemoveRow(ByVal intRow As Integer)
        Try
            'remove a row from the search grid
            'do not allow removal of last row
            If prvtArrGrid(0).Count - 1 >= intRow Then
                'remove row from all columns
                For intCInd As Integer = 0 To prvtArrGrid.GetUpperBound(0)
                    prvtArrGrid(intCInd).RemoveAt(intRow)
                Next
            End If
        Catch exp As Exception
            Throw New Exception("Search Grid Remove Row Error - " & Err.Description)
        End Try
    End Sub

    Default Public Property SetValue(ByVal intRow As Integer, ByVal intColumn As Integer) As Integer
        Get
            Try
                ' Only upper bounds are checked here too, so a negative index fails in the
                ' ArrayList. Every failure comes out as a plain Exception carrying the message.
                If intRow <= prvtArrGrid(0).Count - 1 And intColumn <= prvtArrGrid.GetUpperBound(0) Then
                    Return prvtArrGrid(intColumn).Item(intRow)
                Else
                    Throw New ApplicationException("Row or Column Does Not Exist")
                End If
            Catch exp As Exception
                Throw New Exception("Search Grid Get SetValue Error - " & Err.Description)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                'check if row and column exist
                If intRow <= prvtArrGrid(0).Count - 1 And intColumn <= prvtArrGrid.GetUpperBound(0) Then
                    prvtArrGrid(intColumn).Item(intRow) = Value
                Else
                    Throw New ApplicationException("Row or Column Does Not Exist")
                End If
            Catch exp As Exception
                Throw New Exception("Search Grid Set SetValue Error - " & Err.Description)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' No type is declared, so RowCount and ColumnCount return Object.
    ''' </summary>
    Public ReadOnly Property RowCount()
        Get
            Return prvtArrGrid(0).Count
        End Get
    End Property

    Public ReadOnly Property ColumnCount()
        Get
            Return prvtArrGrid.GetUpperBound(0) + 1
        End Get
    End Property

    ''' <summary>
    ''' Returns the first row at or after intStart whose cell equals intValue, or -1. For column
    ''' values 5, 7, 5, FindNext(1, column, 5) returns 2. Empty cells match 0.
    ''' </summary>
    Public Function FindNext(ByVal intStart As Integer, ByVal intColumn As Integer, ByVal intValue As Integer) As Integer
        FindNext = -1
        'check that row and column exist
        If intStart <= prvtArrGrid(0).Count - 1 And intColumn <= prvtArrGrid.GetUpperBound(0) Then
            For intRInd As Integer = intStart To prvtArrGrid(intColumn).Count - 1
                If prvtArrGrid(intColumn).Item(intRInd) = intValue Then
                    'found the value
                    FindNext = intRInd : Exit For
                End If
            Next
        Else
            Return -1
        End If
    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Dispose only drops the grid, so any later call fails like the parameterless
                ' constructor.
                prvtArrGrid = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class

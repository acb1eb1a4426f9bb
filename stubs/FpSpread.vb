' Stand-in for FarPoint Spread.NET's grid, which no package served here holds: FpSpread is a plain
' Control whose sheets keep a row count and the text of each cell; nothing is drawn.
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace FarPoint.Win.Spread
    Public Enum SplitBoxPolicy
        Never
    End Enum

    Public Enum ScrollBarPolicy
        Never
    End Enum

    Public Class FpSpread
        Inherits System.Windows.Forms.Control
        Implements ISupportInitialize

        Public ReadOnly Property Sheets As New List(Of SheetView)
        Public Property ColumnSplitBoxPolicy As SplitBoxPolicy
        Public Property HorizontalScrollBarPolicy As ScrollBarPolicy
        Public Property VerticalScrollBarPolicy As ScrollBarPolicy

        Public ReadOnly Property ActiveSheet As SheetView
            Get
                Return Sheets(0)
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class SheetView
        Implements ISupportInitialize

        Private ReadOnly CellList As New Dictionary(Of (Integer, Integer), Cell)

        Public Property SheetName As String
        Public Property ReferenceStyle As Model.ReferenceStyle
        Public Property RowCount As Integer
        Public Property ColumnCount As Integer
        Public Property ActiveRowIndex As Integer
        Public Property ActiveColumnIndex As Integer
        Public ReadOnly Property RowHeader As New RowHeader
        Public ReadOnly Property Rows As Rows

        Public Sub New()
            Rows = New Rows(Me)
        End Sub

        Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Cell
            Get
                If Not CellList.ContainsKey((Row, Column)) Then CellList((Row, Column)) = New Cell
                Return CellList((Row, Column))
            End Get
        End Property

        Public Sub Reset()
            CellList.Clear()
            RowCount = 0
            ColumnCount = 0
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class Rows
        Private ReadOnly Sheet As SheetView

        Public Sub New(ByVal Sheet As SheetView)
            Me.Sheet = Sheet
        End Sub

        Public Property Count As Integer
            Get
                Return Sheet.RowCount
            End Get
            Set(ByVal Value As Integer)
                Sheet.RowCount = Value
            End Set
        End Property
    End Class

    Public Class Cell
        Public Property Text As String = ""
    End Class

    Public Class RowHeader
        Public ReadOnly Property Columns As New Columns
    End Class

    Public Class Columns
        Public ReadOnly Property [Default] As New Column
    End Class

    Public Class Column
        Public Property Resizable As Boolean = True
    End Class
End Namespace

Namespace FarPoint.Win.Spread.Model
    Public Enum ReferenceStyle
        A1
        R1C1
    End Enum
End Namespace

' Stand-in for the ADODB COM library (Microsoft ActiveX Data Objects), which does not exist on
' this runtime. Recordset is a rewindable, read-only cursor over the rows of a DataTable that
' SysServer fills from the SQLite database; only the members this project calls are here.
Imports System.Data

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
    End Enum

    Public Class Field
        Private ReadOnly objRs As Recordset
        Private ReadOnly lColumn As Integer

        Friend Sub New(objOwner As Recordset, lIndex As Integer)
            objRs = objOwner
            lColumn = lIndex
        End Sub

        ''' <summary>The value in the current row; DBNull for NULL. Reading at EOF or BOF throws as ADO does.</summary>
        Public ReadOnly Property Value As Object
            Get
                If objRs.EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Return objRs.Table.Rows(objRs.Position)(lColumn)
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly objRs As Recordset

        Friend Sub New(objOwner As Recordset)
            objRs = objOwner
        End Sub

        Default Public ReadOnly Property Item(oIndex As Object) As Field
            Get
                Dim lIndex As Integer
                If TypeOf oIndex Is String Then
                    lIndex = objRs.Table.Columns.IndexOf(CStr(oIndex))
                    If lIndex < 0 Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name: " & CStr(oIndex))
                Else
                    lIndex = CInt(oIndex)
                End If
                Return New Field(objRs, lIndex)
            End Get
        End Property
    End Class

    Public Class Recordset
        Private objTable As New DataTable
        Private lPosition As Integer

        Public Sub New()
        End Sub

        Friend Sub New(objData As DataTable)
            Open(objData)
        End Sub

        ''' <summary>Points the cursor at the rows of a result, on the first row.</summary>
        Friend Sub Open(objData As DataTable)
            objTable = objData
            lPosition = 0
        End Sub

        Friend ReadOnly Property Table As DataTable
            Get
                Return objTable
            End Get
        End Property

        Friend ReadOnly Property Position As Integer
            Get
                Return lPosition
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return lPosition >= objTable.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            If lPosition < objTable.Rows.Count Then lPosition += 1
        End Sub

        Public Sub MoveFirst()
            lPosition = 0
        End Sub
    End Class

End Namespace

' Stand-in for the maker's warehouse module (Fennoza.AWWMSMain), which lies outside this repository: a material of the material master.
' Only the members this project calls, stored as one row of table MTMaterial.
Namespace Fennoza.AWWMSMain

    Public Class MTMaterial
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("MTMaterial", "MaterialID")
        End Sub

        Public Property MaterialID As Integer
        Public Property MaterialNameC As String
        Public Property PriceSale As Decimal
        Public Property MaterialNo As String
        Public Property ValidFlag As Integer


        Private ReadOnly objPackage As New MTPackage

        ''' <summary>The material's package (the first MTPackage row of its MaterialNo).</summary>
        Public ReadOnly Property Obj_Package As MTPackage
            Get
                Return objPackage
            End Get
        End Property

        ''' <summary>Loads a material by its number, with its package.</summary>
        Public Overloads Function LoadFromDB(strMaterialNo As String) As Boolean
            Dim objTable As DataTable = G_objService.DB_ExecParamSelect("Select MaterialID From MTMaterial Where MaterialNo=@p0", {strMaterialNo})
            If objTable.Rows.Count = 0 Then
                ClearData()
                Return False
            End If
            If Not LoadFromDB(CInt(objTable.Rows(0)(0))) Then Return False
            objPackage.SetService(G_objService)
            objTable = G_objService.DB_ExecParamSelect("Select PackageID From MTPackage Where MaterialNo=@p0 Order By PackageID Limit 1", {strMaterialNo})
            If objTable.Rows.Count = 0 Then
                objPackage.ClearData()
            Else
                objPackage.LoadFromDB(CInt(objTable.Rows(0)(0)))
            End If
            Return True
        End Function
    End Class

End Namespace

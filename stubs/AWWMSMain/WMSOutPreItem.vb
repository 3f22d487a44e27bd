' Stand-in for the maker's warehouse module (Fennoza.AWWMSMain), which lies outside this repository: a line of a warehouse outbound request.
' Only the members this project calls, stored as one row of table WMSOutPreItem.
Namespace Fennoza.AWWMSMain

    Public Class WMSOutPreItem
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("WMSOutPreItem", "OutPreItemID")
        End Sub

        Public Property OutPreItemID As Integer
        Public Property OrderBillID As Integer
        Public Property OutPreItemAmount As Decimal
        Public Property OutPreItemCargoName As String
        Public Property OutPreItemCargoNo As String
        Public Property OutPreItemCodeNo As String
        Public Property OutPreItemHeight As Decimal
        Public Property OutPreItemLength As Decimal
        Public Property OutPreItemNote As String
        Public Property OutPreItemPri As Decimal
        Public Property OutPreItemQty As Decimal
        Public Property OutPreItemStyleNo As String
        Public Property OutPreItemTolVol As Decimal
        Public Property OutPreItemTolWt As Decimal
        Public Property OutPreItemVolumn As Decimal
        Public Property OutPreItemWeight As Decimal
        Public Property OutPreItemWidth As Decimal
        Public Property OutPrePackageQty As Decimal
        Public Property PackageName As String
        Public Property OutPreItemPerWt As Decimal
        Public Property OutPreItemPerVol As Decimal


        ''' <summary>
        ''' Fills name, package, unit weight and volume, and the totals for the quantity from the material
        ''' of OutPreItemCargoNo. False when there is no such material.
        ''' </summary>
        Public Function MakeDefFromMaterial() As Boolean
            Dim objMaterial As New MTMaterial
            objMaterial.SetService(G_objService)
            If Not objMaterial.LoadFromDB(OutPreItemCargoNo) Then Return False
            OutPreItemCargoName = objMaterial.MaterialNameC
            PackageName = objMaterial.Obj_Package.PackageStyle
            OutPreItemPerWt = objMaterial.Obj_Package.WTCount
            OutPreItemPerVol = objMaterial.Obj_Package.VOLCount
            OutPreItemTolWt = OutPreItemQty * OutPreItemPerWt
            OutPreItemTolVol = OutPreItemQty * OutPreItemPerVol
            Return True
        End Function
    End Class

End Namespace

' Stand-in for the maker's warehouse module (Fennoza.AWWMSMain), which lies outside this repository: a line of a warehouse inbound request.
' Only the members this project calls, stored as one row of table WMSInPreItem.
Namespace Fennoza.AWWMSMain

    Public Class WMSInPreItem
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("WMSInPreItem", "InPreItemID")
        End Sub

        Public Property InPreItemID As Integer
        Public Property InPreItemAmount As Decimal
        Public Property InPreItemCargoName As String
        Public Property InPreItemCargoNo As String
        Public Property InPreItemCodeNo As String
        Public Property InPreItemHeight As Decimal
        Public Property InPreItemLength As Decimal
        Public Property InPreItemNote As String
        Public Property InPreItemPri As Decimal
        Public Property InPreItemQty As Decimal
        Public Property InPreItemStyleNo As String
        Public Property InPreItemTolVol As Decimal
        Public Property InPreItemTolWt As Decimal
        Public Property InPreItemVolumn As Decimal
        Public Property InPreItemWeight As Decimal
        Public Property InPreItemWidth As Decimal
        Public Property InPrePackageQty As Decimal
        Public Property OrderBillID As Integer
        Public Property PackageName As String
        Public Property InPreItemPerWt As Decimal
        Public Property InPreItemPerVol As Decimal


        ''' <summary>
        ''' Fills name, package, unit weight and volume, and the totals for the quantity from the material
        ''' of InPreItemCargoNo. False when there is no such material.
        ''' </summary>
        Public Function MakeDefFromMaterial() As Boolean
            Dim objMaterial As New MTMaterial
            objMaterial.SetService(G_objService)
            If Not objMaterial.LoadFromDB(InPreItemCargoNo) Then Return False
            InPreItemCargoName = objMaterial.MaterialNameC
            PackageName = objMaterial.Obj_Package.PackageStyle
            InPreItemPerWt = objMaterial.Obj_Package.WTCount
            InPreItemPerVol = objMaterial.Obj_Package.VOLCount
            InPreItemTolWt = InPreItemQty * InPreItemPerWt
            InPreItemTolVol = InPreItemQty * InPreItemPerVol
            Return True
        End Function
    End Class

End Namespace

Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports Valtatia.Data

Partial Public Class DbPcsProductAdditional

	Private m_gProductAdditionalID As Guid
	Private m_dProductLogDateTime As DateTime?
	Private m_strProductCode As String
	Private m_decFreightCost As Decimal?
	Private m_intProductCoOLPercentage As Integer?
	Private m_strProductCoOLDescription As String
	Private m_blnProductCoOLLogo As Boolean?
	Private m_strProductAdditionalLabelName1 As String
	Private m_strProductAdditionalLabelName2 As String
	Private m_dProductCreated As DateTime?
	Private m_decVehicleID As Decimal?
	Private m_decProductWastePercentage As Decimal?
	Private m_blnProductPurchaseWB As Boolean?
	Private m_blnProductEnableSelection As Boolean?
	Private m_strProductOrderType As String
	Private m_blnProductTraceble As Boolean?
	Private m_strProductPurchaseGLCode As String
	Private m_blnProductPackagingPod As Boolean?
	Private m_blnProductPackagingTray As Boolean?
	Private m_blnProductPackagingFilm As Boolean?
	Private m_strProductBinNo As String
	Private m_decProductCostPrice As Decimal?
	Private m_blnProductPOZeroValue As Boolean?
	Private m_lngProductDefaultLocationID As Long?
	Private m_decProductOnCost As Decimal?
	Private m_decProductPackPerBag As Decimal?
	Private m_blnProductAtriaSync As Boolean?
	Private m_blnProductPrintLabel As Boolean?
	Private m_strProductBagSize As String
	Private m_decProductAveWeight As Decimal?
	Private m_blnProductOrganic As Boolean?
	Private m_intProductPriority As Integer?
	Private m_decProductStarRating As Decimal?
	Private m_blnProductIsContainer As Boolean?

	Protected Sub New(drReader As SqlDataReader)
		m_gProductAdditionalID = CType(drReader.Item(0), Guid)
		m_dProductLogDateTime = If(Not drReader.IsDBNull(1), New DateTime?(CType(drReader.Item(1), DateTime)), Nothing)
		m_strProductCode = If(drReader.IsDBNull(2), Nothing, CType(drReader.Item(2), String))
		m_decFreightCost = If(Not drReader.IsDBNull(3), New Decimal?(CType(drReader.Item(3), Decimal)), Nothing)
		m_intProductCoOLPercentage = If(Not drReader.IsDBNull(4), New Integer?(CType(drReader.Item(4), Integer)), Nothing)
		m_strProductCoOLDescription = If(drReader.IsDBNull(5), Nothing, CType(drReader.Item(5), String))
		m_blnProductCoOLLogo = If(Not drReader.IsDBNull(6), New Boolean?(CType(drReader.Item(6), Boolean)), Nothing)
		m_strProductAdditionalLabelName1 = If(drReader.IsDBNull(7), Nothing, CType(drReader.Item(7), String))
		m_strProductAdditionalLabelName2 = If(drReader.IsDBNull(8), Nothing, CType(drReader.Item(8), String))
		m_dProductCreated = If(Not drReader.IsDBNull(9), New DateTime?(CType(drReader.Item(9), DateTime)), Nothing)
		m_decVehicleID = If(Not drReader.IsDBNull(10), New Decimal?(CType(drReader.Item(10), Decimal)), Nothing)
		m_decProductWastePercentage = If(Not drReader.IsDBNull(11), New Decimal?(CType(drReader.Item(11), Decimal)), Nothing)
		m_blnProductPurchaseWB = If(Not drReader.IsDBNull(12), New Boolean?(CType(drReader.Item(12), Boolean)), Nothing)
		m_blnProductEnableSelection = If(Not drReader.IsDBNull(13), New Boolean?(CType(drReader.Item(13), Boolean)), Nothing)
		m_strProductOrderType = If(drReader.IsDBNull(14), Nothing, CType(drReader.Item(14), String))
		m_blnProductTraceble = If(Not drReader.IsDBNull(15), New Boolean?(CType(drReader.Item(15), Boolean)), Nothing)
		m_strProductPurchaseGLCode = If(drReader.IsDBNull(16), Nothing, CType(drReader.Item(16), String))
		m_blnProductPackagingPod = If(Not drReader.IsDBNull(17), New Boolean?(CType(drReader.Item(17), Boolean)), Nothing)
		m_blnProductPackagingTray = If(Not drReader.IsDBNull(18), New Boolean?(CType(drReader.Item(18), Boolean)), Nothing)
		m_blnProductPackagingFilm = If(Not drReader.IsDBNull(19), New Boolean?(CType(drReader.Item(19), Boolean)), Nothing)
		m_strProductBinNo = If(drReader.IsDBNull(20), Nothing, CType(drReader.Item(20), String))
		m_decProductCostPrice = If(Not drReader.IsDBNull(21), New Decimal?(CType(drReader.Item(21), Decimal)), Nothing)
		m_blnProductPOZeroValue = If(Not drReader.IsDBNull(22), New Boolean?(CType(drReader.Item(22), Boolean)), Nothing)
		m_lngProductDefaultLocationID = If(Not drReader.IsDBNull(23), New Long?(CType(drReader.Item(23), Long)), Nothing)
		m_decProductOnCost = If(Not drReader.IsDBNull(24), New Decimal?(CType(drReader.Item(24), Decimal)), Nothing)
		m_decProductPackPerBag = If(Not drReader.IsDBNull(25), New Decimal?(CType(drReader.Item(25), Decimal)), Nothing)
		m_blnProductAtriaSync = If(Not drReader.IsDBNull(26), New Boolean?(CType(drReader.Item(26), Boolean)), Nothing)
		m_blnProductPrintLabel = If(Not drReader.IsDBNull(27), New Boolean?(CType(drReader.Item(27), Boolean)), Nothing)
		m_strProductBagSize = If(drReader.IsDBNull(28), Nothing, CType(drReader.Item(28), String))
		m_decProductAveWeight = If(Not drReader.IsDBNull(29), New Decimal?(CType(drReader.Item(29), Decimal)), Nothing)
		m_blnProductOrganic = If(Not drReader.IsDBNull(30), New Boolean?(CType(drReader.Item(30), Boolean)), Nothing)
		m_intProductPriority = If(Not drReader.IsDBNull(31), New Integer?(CType(drReader.Item(31), Integer)), Nothing)
		m_decProductStarRating = If(Not drReader.IsDBNull(32), New Decimal?(CType(drReader.Item(32), Decimal)), Nothing)
		m_blnProductIsContainer = If(Not drReader.IsDBNull(33), New Boolean?(CType(drReader.Item(33), Boolean)), Nothing)
	End Sub

	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
		If oOrdinals.FieldProductAdditionalID > -1 Then
			m_gProductAdditionalID = CType(drReader.Item(oOrdinals.FieldProductAdditionalID), Guid)
		End If
		If oOrdinals.FieldProductLogDateTime > -1 Then
			m_dProductLogDateTime = If(Not drReader.IsDBNull(oOrdinals.FieldProductLogDateTime), New DateTime?(CType(drReader.Item(oOrdinals.FieldProductLogDateTime), DateTime)), Nothing)
		End If
		If oOrdinals.FieldProductCode > -1 Then
			m_strProductCode = If(drReader.IsDBNull(oOrdinals.FieldProductCode), Nothing, CType(drReader.Item(oOrdinals.FieldProductCode), String))
		End If
		If oOrdinals.FieldFreightCost > -1 Then
			m_decFreightCost = If(Not drReader.IsDBNull(oOrdinals.FieldFreightCost), New Decimal?(CType(drReader.Item(oOrdinals.FieldFreightCost), Decimal)), Nothing)
		End If
		If oOrdinals.FieldProductCoOLPercentage > -1 Then
			m_intProductCoOLPercentage = If(Not drReader.IsDBNull(oOrdinals.FieldProductCoOLPercentage), New Integer?(CType(drReader.Item(oOrdinals.FieldProductCoOLPercentage), Integer)), Nothing)
		End If
		If oOrdinals.FieldProductCoOLDescription > -1 Then
			m_strProductCoOLDescription = If(drReader.IsDBNull(oOrdinals.FieldProductCoOLDescription), Nothing, CType(drReader.Item(oOrdinals.FieldProductCoOLDescription), String))
		End If
		If oOrdinals.FieldProductCoOLLogo > -1 Then
			m_blnProductCoOLLogo = If(Not drReader.IsDBNull(oOrdinals.FieldProductCoOLLogo), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductCoOLLogo), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductAdditionalLabelName1 > -1 Then
			m_strProductAdditionalLabelName1 = If(drReader.IsDBNull(oOrdinals.FieldProductAdditionalLabelName1), Nothing, CType(drReader.Item(oOrdinals.FieldProductAdditionalLabelName1), String))
		End If
		If oOrdinals.FieldProductAdditionalLabelName2 > -1 Then
			m_strProductAdditionalLabelName2 = If(drReader.IsDBNull(oOrdinals.FieldProductAdditionalLabelName2), Nothing, CType(drReader.Item(oOrdinals.FieldProductAdditionalLabelName2), String))
		End If
		If oOrdinals.FieldProductCreated > -1 Then
			m_dProductCreated = If(Not drReader.IsDBNull(oOrdinals.FieldProductCreated), New DateTime?(CType(drReader.Item(oOrdinals.FieldProductCreated), DateTime)), Nothing)
		End If
		If oOrdinals.FieldVehicleID > -1 Then
			m_decVehicleID = If(Not drReader.IsDBNull(oOrdinals.FieldVehicleID), New Decimal?(CType(drReader.Item(oOrdinals.FieldVehicleID), Decimal)), Nothing)
		End If
		If oOrdinals.FieldProductWastePercentage > -1 Then
			m_decProductWastePercentage = If(Not drReader.IsDBNull(oOrdinals.FieldProductWastePercentage), New Decimal?(CType(drReader.Item(oOrdinals.FieldProductWastePercentage), Decimal)), Nothing)
		End If
		If oOrdinals.FieldProductPurchaseWB > -1 Then
			m_blnProductPurchaseWB = If(Not drReader.IsDBNull(oOrdinals.FieldProductPurchaseWB), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductPurchaseWB), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductEnableSelection > -1 Then
			m_blnProductEnableSelection = If(Not drReader.IsDBNull(oOrdinals.FieldProductEnableSelection), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductEnableSelection), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductOrderType > -1 Then
			m_strProductOrderType = If(drReader.IsDBNull(oOrdinals.FieldProductOrderType), Nothing, CType(drReader.Item(oOrdinals.FieldProductOrderType), String))
		End If
		If oOrdinals.FieldProductTraceble > -1 Then
			m_blnProductTraceble = If(Not drReader.IsDBNull(oOrdinals.FieldProductTraceble), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductTraceble), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductPurchaseGLCode > -1 Then
			m_strProductPurchaseGLCode = If(drReader.IsDBNull(oOrdinals.FieldProductPurchaseGLCode), Nothing, CType(drReader.Item(oOrdinals.FieldProductPurchaseGLCode), String))
		End If
		If oOrdinals.FieldProductPackagingPod > -1 Then
			m_blnProductPackagingPod = If(Not drReader.IsDBNull(oOrdinals.FieldProductPackagingPod), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductPackagingPod), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductPackagingTray > -1 Then
			m_blnProductPackagingTray = If(Not drReader.IsDBNull(oOrdinals.FieldProductPackagingTray), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductPackagingTray), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductPackagingFilm > -1 Then
			m_blnProductPackagingFilm = If(Not drReader.IsDBNull(oOrdinals.FieldProductPackagingFilm), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductPackagingFilm), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductBinNo > -1 Then
			m_strProductBinNo = If(drReader.IsDBNull(oOrdinals.FieldProductBinNo), Nothing, CType(drReader.Item(oOrdinals.FieldProductBinNo), String))
		End If
		If oOrdinals.FieldProductCostPrice > -1 Then
			m_decProductCostPrice = If(Not drReader.IsDBNull(oOrdinals.FieldProductCostPrice), New Decimal?(CType(drReader.Item(oOrdinals.FieldProductCostPrice), Decimal)), Nothing)
		End If
		If oOrdinals.FieldProductPOZeroValue > -1 Then
			m_blnProductPOZeroValue = If(Not drReader.IsDBNull(oOrdinals.FieldProductPOZeroValue), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductPOZeroValue), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductDefaultLocationID > -1 Then
			m_lngProductDefaultLocationID = If(Not drReader.IsDBNull(oOrdinals.FieldProductDefaultLocationID), New Long?(CType(drReader.Item(oOrdinals.FieldProductDefaultLocationID), Long)), Nothing)
		End If
		If oOrdinals.FieldProductOnCost > -1 Then
			m_decProductOnCost = If(Not drReader.IsDBNull(oOrdinals.FieldProductOnCost), New Decimal?(CType(drReader.Item(oOrdinals.FieldProductOnCost), Decimal)), Nothing)
		End If
		If oOrdinals.FieldProductPackPerBag > -1 Then
			m_decProductPackPerBag = If(Not drReader.IsDBNull(oOrdinals.FieldProductPackPerBag), New Decimal?(CType(drReader.Item(oOrdinals.FieldProductPackPerBag), Decimal)), Nothing)
		End If
		If oOrdinals.FieldProductAtriaSync > -1 Then
			m_blnProductAtriaSync = If(Not drReader.IsDBNull(oOrdinals.FieldProductAtriaSync), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductAtriaSync), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductPrintLabel > -1 Then
			m_blnProductPrintLabel = If(Not drReader.IsDBNull(oOrdinals.FieldProductPrintLabel), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductPrintLabel), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductBagSize > -1 Then
			m_strProductBagSize = If(drReader.IsDBNull(oOrdinals.FieldProductBagSize), Nothing, CType(drReader.Item(oOrdinals.FieldProductBagSize), String))
		End If
		If oOrdinals.FieldProductAveWeight > -1 Then
			m_decProductAveWeight = If(Not drReader.IsDBNull(oOrdinals.FieldProductAveWeight), New Decimal?(CType(drReader.Item(oOrdinals.FieldProductAveWeight), Decimal)), Nothing)
		End If
		If oOrdinals.FieldProductOrganic > -1 Then
			m_blnProductOrganic = If(Not drReader.IsDBNull(oOrdinals.FieldProductOrganic), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductOrganic), Boolean)), Nothing)
		End If
		If oOrdinals.FieldProductPriority > -1 Then
			m_intProductPriority = If(Not drReader.IsDBNull(oOrdinals.FieldProductPriority), New Integer?(CType(drReader.Item(oOrdinals.FieldProductPriority), Integer)), Nothing)
		End If
		If oOrdinals.FieldProductStarRating > -1 Then
			m_decProductStarRating = If(Not drReader.IsDBNull(oOrdinals.FieldProductStarRating), New Decimal?(CType(drReader.Item(oOrdinals.FieldProductStarRating), Decimal)), Nothing)
		End If
		If oOrdinals.FieldProductIsContainer > -1 Then
			m_blnProductIsContainer = If(Not drReader.IsDBNull(oOrdinals.FieldProductIsContainer), New Boolean?(CType(drReader.Item(oOrdinals.FieldProductIsContainer), Boolean)), Nothing)
		End If
	End Sub

	Protected Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
	End Sub

End Class

' Sends product and tag data from the PCS database to an electronic shelf label service through an
' ESL.ESLWrapper. The constructor stores the connection strings and builds the wrapper via
' LoadESLConfiguration, so the wrapper exists before ImportData runs. ImportData reads the label
' table, and when it has rows it connects the wrapper, imports the products and then binds the
' tags, awaiting each step in that order.
Imports System.Data.SqlClient
Imports Valtatia.Logging
Public Class clsESLHelpers

	Private m_strErrorMsg As String = ""
	Private m_strConnectionString_PCS As String = ""
	Private m_strConnectionString_SMS As String = ""

	Private m_dicParameters As Dictionary(Of String, String) = Nothing

	Private m_strESLStoreID As String = ""
	Private m_strESLMerchantID As String = ""
	Private m_objESL As ESL.ESLWrapper

	Public Sub New(ByVal strPCSConnection As String, _
									ByVal strSMSConnection As String, _
									Optional ByVal dicParameters As Dictionary(Of String, String) = Nothing _
									)

		MyBase.New()

		m_strConnectionString_PCS = strPCSConnection
		m_strConnectionString_SMS = strSMSConnection

		m_dicParameters = dicParameters

		Call LoadESLConfiguration()

	End Sub

	''' <summary>
	''' Endpoints and credentials are fixed here rather than read from the parameters dictionary, so
	''' every instance targets the same service account.
	''' </summary>
	Private Sub LoadESLConfiguration()

		Dim configuration As New ESL.ESLAPIConfiguration()

		configuration.APIURL = "https://esl-eu.zkong.com/zk"
		configuration.PublicKeyURL = "https://esl-eu.zkong.com/zk/user/getErpPublicKey"
		configuration.LoginURL = "https://esl-eu.zkong.com/zk/user/login"
		configuration.Username = "<ESL_USERNAME>"
		configuration.Password = "<ESL_PASSWORD>"

		m_objESL = New ESL.ESLWrapper(configuration)


	End Sub

	Private Async Function ImportProducts(ByVal dt As DataTable) As Task(Of String)

		Log.LogInfo("clsESLHelpers_ImportProducts START")


		Dim modelimport As New ESL.Model.BatchImportItem
		modelimport.agencyId = "<ESL_AGENCY_ID>"
		modelimport.merchantId = "<ESL_MERCHANT_ID>"
		modelimport.storeID = "<ESL_STORE_ID>"

		Dim itemList As New List(Of ESL.Model.Item)


		' Passing True keeps only distinct rows over these four columns, so a product that appears
		' on several tag rows is sent once; BindingTags still receives every row.
		Dim dtProduct As DataTable = dt.DefaultView.ToTable(True, "fldProductCode", "fldProductEANBarcode", "fldProductDescription", "fldProductPrice")


		For Each drO As DataRow In dtProduct.Rows

			Dim itemNew As New ESL.Model.Item
			itemNew.attrCategory = "Melsarix-Group1"
			itemNew.attrName = "Normal Price"
			itemNew.barCode = drO("fldProductEANBarcode")
			itemNew.itemTitle = drO("fldProductDescription")
			itemNew.productCode = drO("fldProductCode")
			' The price is sent in whole hundredths, for example 12.34 * 100 = 1234, which "F0"
			' formats as "1234" with no decimal places.
			itemNew.originalPrice = clsGeneralMethods.ParseDecimal(drO("fldProductPrice") * 100.0, -1, 0D).ToString("F0")
			itemNew.price = clsGeneralMethods.ParseDecimal(drO("fldProductPrice") * 100.0, -1, 0D).ToString("F0")
			itemList.Add(itemNew)
		Next
		modelimport.itemList = itemList

		Await m_objESL.BatchImport(modelimport, 5)

		Log.LogInfo("clsESLHelpers_ImportProducts END")

		Return ""

	End Function

	Private Async Function BindingTags(ByVal dt As DataTable) As Task(Of String)
		Log.LogInfo("clsESLHelpers_BindingTags START")

		Dim modelBind As New ESL.Model.BatchBindItem
		modelBind.storeId = "<ESL_STORE_ID>"

		Dim tagItemBinds As New List(Of ESL.Model.TagItemBind)
		' One binding is built per row, with no de-duplication, pairing the row's tag number with
		' its product barcode.
		For Each drO As DataRow In dt.Rows
			Dim tagbind As New ESL.Model.TagItemBind
			tagbind.eslBarcode = drO("TagNumber")
			tagbind.itemBarcode = drO("fldProductEANBarcode")
			tagItemBinds.Add(tagbind)

		Next
		modelBind.tagItemBinds = tagItemBinds

		Await m_objESL.BatchBind(modelBind, 5)

		Log.LogInfo("clsESLHelpers_BindingTags END")

		Return ""
	End Function

	''' <summary>
	''' This is an Async Sub, so callers cannot await it; control returns to the caller at the first
	''' Await.
	''' </summary>
	Public Async Sub ImportData()

		Using sqlConn = New SqlConnection(m_strConnectionString_PCS)
			sqlConn.Open()

			Dim dt As DataTable = PlantControlSystem.clsPCSElectronicShelfLabel.GetElectronicShelfLabelDataTable(sqlConn)

			' An empty table skips the service entirely: no connect, import or bind happens.
			If dt.Rows.Count > 0 Then
				Await m_objESL.ConnectToESL()

				Await ImportProducts(dt)

				Await BindingTags(dt)

			End If

			sqlConn.Close()

		End Using


	End Sub


End Class

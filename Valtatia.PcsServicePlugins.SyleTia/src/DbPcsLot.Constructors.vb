' Builds DbPcsLot records from the current row of a SqlDataReader and raises change notifications
' for whatever is bound to them. The protected reader constructor works out column positions from
' the reader itself and hands them to the public constructor. That constructor copies each column
' whose position is above -1 into its backing field and marks the instance as not new, while the
' parameterless constructor reads nothing. Columns that may hold DBNull become nullable values or
' Nothing; the rest are converted directly, so the row must hold a value in each of them.
' RaisePropertyChanged raises the PropertyChanged event of INotifyPropertyChanged with the name it
' is given.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbPcsLot
    Implements INotifyPropertyChanged

#Region " Constructors "

    ''' <summary>
    ''' Builds a lot without reading any row, so every field keeps its declared value. Unlike the
    ''' reader constructors, it leaves m_blnIsNew as declared instead of clearing it.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>Reads the current row by column name, as the ordinals find it.</summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' Me.New must be the first statement, so the Ordinals object is built inline from this
        ' same reader on every call. Code that reads many rows can build one Ordinals and pass it
        ' to the public constructor instead.
        Me.New(drReader, New Ordinals(drReader))
    End Sub

    ''' <summary>
    ''' Reads only the row the reader is positioned on, so Read must already have returned True. The
    ''' ordinals index into drReader directly, so they must describe this reader's result set, or
    ''' values land in the wrong fields.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As DbPcsLot.Ordinals)
        ' Set before any column is read because a row from the database is not new, even when
        ' every ordinal is -1 and no column gets copied.
        m_blnIsNew = False
        ' Each column follows one guard: an ordinal of -1 or below skips it, and its field keeps
        ' whatever value it had. This column is converted straight from the Object the reader
        ' returns, with no DBNull check, so DBNull here would fail the conversion.
        If (oOrdinals.FieldfldLotID > -1) Then m_lngfldLotID = drReader.Item(oOrdinals.FieldfldLotID)
        If (oOrdinals.FieldfldDate > -1) Then m_dfldDate = drReader.Item(oOrdinals.FieldfldDate)
        If (oOrdinals.FieldfldLotNumber > -1) Then m_intfldLotNumber = drReader.Item(oOrdinals.FieldfldLotNumber)
        ' Nullable pattern: IsDBNull is tested first, and only a real value is converted. For
        ' example, if the delivery-date ordinal is 3 and column 3 holds DBNull, the field becomes
        ' Nothing; if it holds a date, CDate wraps it in a Date?.
        If (oOrdinals.FieldfldDeliveryDate > -1) Then m_dfldDeliveryDate = If(Not (drReader.IsDBNull(oOrdinals.FieldfldDeliveryDate)), New Date?(CDate(drReader.Item(oOrdinals.FieldfldDeliveryDate))), Nothing)
        ' String columns without an IsDBNull test are assigned through an implicit conversion from
        ' Object, so the row must carry a value here rather than DBNull.
        If (oOrdinals.FieldfldPen > -1) Then m_strfldPen = drReader.Item(oOrdinals.FieldfldPen)
        If (oOrdinals.FieldfldProducerID > -1) Then m_lngfldProducerID = If(Not (drReader.IsDBNull(oOrdinals.FieldfldProducerID)), New Long?(CLng(drReader.Item(oOrdinals.FieldfldProducerID))), Nothing)
        If (oOrdinals.FieldfldAgentID > -1) Then m_lngfldAgentID = If(Not (drReader.IsDBNull(oOrdinals.FieldfldAgentID)), New Long?(CLng(drReader.Item(oOrdinals.FieldfldAgentID))), Nothing)
        ' Boolean flag read directly, like the other unguarded columns; only the columns wrapped
        ' in IsDBNull tests accept DBNull.
        If (oOrdinals.FieldfldNLISMode > -1) Then m_blnfldNLISMode = drReader.Item(oOrdinals.FieldfldNLISMode)
        If (oOrdinals.FieldfldSpecieCode > -1) Then m_shtfldSpecieCode = drReader.Item(oOrdinals.FieldfldSpecieCode)
        If (oOrdinals.FieldfldGradeFedCode > -1) Then m_strfldGradeFedCode = drReader.Item(oOrdinals.FieldfldGradeFedCode)
        If (oOrdinals.FieldfldHeadCount > -1) Then m_intfldHeadCount = drReader.Item(oOrdinals.FieldfldHeadCount)
        ' A NULL condemned count stays Nothing rather than becoming 0, so an unknown count stays
        ' distinct from a count of zero.
        If (oOrdinals.FieldfldHeadCondemned > -1) Then m_intfldHeadCondemned = If(Not (drReader.IsDBNull(oOrdinals.FieldfldHeadCondemned)), New Integer?(CInt(drReader.Item(oOrdinals.FieldfldHeadCondemned))), Nothing)
        If (oOrdinals.FieldfldHeadDOA > -1) Then m_intfldHeadDOA = If(Not (drReader.IsDBNull(oOrdinals.FieldfldHeadDOA)), New Integer?(CInt(drReader.Item(oOrdinals.FieldfldHeadDOA))), Nothing)
        If (oOrdinals.FieldfldTailtag > -1) Then m_strfldTailtag = drReader.Item(oOrdinals.FieldfldTailtag)
        If (oOrdinals.FieldfldTrim > -1) Then m_shtfldTrim = drReader.Item(oOrdinals.FieldfldTrim)
        If (oOrdinals.FieldfldNote > -1) Then m_strfldNote = drReader.Item(oOrdinals.FieldfldNote)
        ' Decimal price read without a DBNull test, unlike the levy and penalty amounts below,
        ' which map DBNull to Nothing.
        If (oOrdinals.FieldfldDefaultPriceKG > -1) Then m_decfldDefaultPriceKG = drReader.Item(oOrdinals.FieldfldDefaultPriceKG)
        If (oOrdinals.FieldfldGSTExempt > -1) Then m_blnfldGSTExempt = If(Not (drReader.IsDBNull(oOrdinals.FieldfldGSTExempt)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldGSTExempt))), Nothing)
        If (oOrdinals.FieldfldLevyPerHead > -1) Then m_decfldLevyPerHead = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLevyPerHead)), New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldLevyPerHead))), Nothing)
        If (oOrdinals.FieldfldWeighBillNo > -1) Then m_intfldWeighBillNo = If(Not (drReader.IsDBNull(oOrdinals.FieldfldWeighBillNo)), New Integer?(CInt(drReader.Item(oOrdinals.FieldfldWeighBillNo))), Nothing)
        If (oOrdinals.FieldfldMSANo > -1) Then m_strfldMSANo = drReader.Item(oOrdinals.FieldfldMSANo)
        If (oOrdinals.FieldfldMSABreedPerc > -1) Then m_shtfldMSABreedPerc = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSABreedPerc)), New Short?(CShort(drReader.Item(oOrdinals.FieldfldMSABreedPerc))), Nothing)
        If (oOrdinals.FieldfldMSAHGPStatus > -1) Then m_blnfldMSAHGPStatus = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSAHGPStatus)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldMSAHGPStatus))), Nothing)
        If (oOrdinals.FieldfldMSARinseFlush > -1) Then m_blnfldMSARinseFlush = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSARinseFlush)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldMSARinseFlush))), Nothing)
        If (oOrdinals.FieldfldMSAMilkFedVealer > -1) Then m_blnfldMSAMilkFedVealer = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSAMilkFedVealer)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldMSAMilkFedVealer))), Nothing)
        ' For string columns the If operator yields either the reader's Object or Nothing, so
        ' DBNull ends up as a Nothing string and never as a DBNull object.
        If (oOrdinals.FieldfldMSAHungMethod > -1) Then m_strfldMSAHungMethod = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSAHungMethod)), drReader.Item(oOrdinals.FieldfldMSAHungMethod), Nothing)
        ' Read directly with no IsDBNull test, so this column must not be NULL in any row passed
        ' in.
        If (oOrdinals.FieldfldLotProcessed > -1) Then m_blnfldLotProcessed = drReader.Item(oOrdinals.FieldfldLotProcessed)
        If (oOrdinals.FieldfldLevyPecentage > -1) Then m_decfldLevyPecentage = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLevyPecentage)), New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldLevyPecentage))), Nothing)
        If (oOrdinals.FieldfldMSRequired > -1) Then m_blnfldMSRequired = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSRequired)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldMSRequired))), Nothing)
        If (oOrdinals.FieldfldLevyPerKilo > -1) Then m_decfldLevyPerKilo = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLevyPerKilo)), New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldLevyPerKilo))), Nothing)
        If (oOrdinals.FieldfldTest > -1) Then m_strfldTest = If(Not (drReader.IsDBNull(oOrdinals.FieldfldTest)), drReader.Item(oOrdinals.FieldfldTest), Nothing)
        If (oOrdinals.FieldfldComment > -1) Then m_strfldComment = If(Not (drReader.IsDBNull(oOrdinals.FieldfldComment)), drReader.Item(oOrdinals.FieldfldComment), Nothing)
        If (oOrdinals.FieldfldLevyPHD > -1) Then m_decfldLevyPHD = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLevyPHD)), New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldLevyPHD))), Nothing)
        If (oOrdinals.FieldfldHideCompanyID > -1) Then m_lngfldHideCompanyID = If(Not (drReader.IsDBNull(oOrdinals.FieldfldHideCompanyID)), New Long?(CLng(drReader.Item(oOrdinals.FieldfldHideCompanyID))), Nothing)
        If (oOrdinals.FieldfldMSASaleyard > -1) Then m_blnfldMSASaleyard = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSASaleyard)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldMSASaleyard))), Nothing)
        If (oOrdinals.FieldfldProcessorID > -1) Then m_lngfldProcessorID = If(Not (drReader.IsDBNull(oOrdinals.FieldfldProcessorID)), New Long?(CLng(drReader.Item(oOrdinals.FieldfldProcessorID))), Nothing)
        If (oOrdinals.FieldfldPrivateKill > -1) Then m_blnfldPrivateKill = If(Not (drReader.IsDBNull(oOrdinals.FieldfldPrivateKill)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldPrivateKill))), Nothing)
        If (oOrdinals.FieldfldFemalePricePenalty > -1) Then m_decfldFemalePricePenalty = If(Not (drReader.IsDBNull(oOrdinals.FieldfldFemalePricePenalty)), New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldFemalePricePenalty))), Nothing)
        ' Same string pattern as above: a missing column leaves the field untouched, and a NULL
        ' value sets it to Nothing.
        If (oOrdinals.FieldfldLotOrganicRegistrtionNo > -1) Then m_strfldLotOrganicRegistrtionNo = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotOrganicRegistrtionNo)), drReader.Item(oOrdinals.FieldfldLotOrganicRegistrtionNo), Nothing)
        If (oOrdinals.FieldfldLotServiceKill > -1) Then m_blnfldLotServiceKill = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotServiceKill)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldLotServiceKill))), Nothing)
        If (oOrdinals.FieldfldLotOrderNo > -1) Then m_strfldLotOrderNo = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotOrderNo)), drReader.Item(oOrdinals.FieldfldLotOrderNo), Nothing)
        If (oOrdinals.FieldfldLotAdjustmentNote > -1) Then m_strfldLotAdjustmentNote = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotAdjustmentNote)), drReader.Item(oOrdinals.FieldfldLotAdjustmentNote), Nothing)
        If (oOrdinals.FieldfldLotAdjustmentPrice > -1) Then m_decfldLotAdjustmentPrice = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotAdjustmentPrice)), New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldLotAdjustmentPrice))), Nothing)
        If (oOrdinals.FieldfldLotAdjustmentGST > -1) Then m_blnfldLotAdjustmentGST = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotAdjustmentGST)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldLotAdjustmentGST))), Nothing)
        If (oOrdinals.FieldfldPricingCode > -1) Then m_strfldPricingCode = If(Not (drReader.IsDBNull(oOrdinals.FieldfldPricingCode)), drReader.Item(oOrdinals.FieldfldPricingCode), Nothing)
        If (oOrdinals.FieldfldLotFileMSA > -1) Then m_strfldLotFileMSA = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotFileMSA)), drReader.Item(oOrdinals.FieldfldLotFileMSA), Nothing)
        If (oOrdinals.FieldfldLotFileNVD > -1) Then m_strfldLotFileNVD = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotFileNVD)), drReader.Item(oOrdinals.FieldfldLotFileNVD), Nothing)
        If (oOrdinals.FieldfldLotFileOrganic > -1) Then m_strfldLotFileOrganic = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotFileOrganic)), drReader.Item(oOrdinals.FieldfldLotFileOrganic), Nothing)
        If (oOrdinals.FieldfldLotLevyBIO > -1) Then m_decfldLotLevyBIO = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotLevyBIO)), New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldLotLevyBIO))), Nothing)
        If (oOrdinals.FieldfldLotExport > -1) Then m_blnfldLotExport = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotExport)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldLotExport))), Nothing)
        If (oOrdinals.FieldfldLotTimeOwned > -1) Then m_strfldLotTimeOwned = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotTimeOwned)), drReader.Item(oOrdinals.FieldfldLotTimeOwned), Nothing)
        If (oOrdinals.FieldfldLotVendorBread > -1) Then m_blnfldLotVendorBread = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotVendorBread)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldLotVendorBread))), Nothing)
        If (oOrdinals.FieldfldLotBrand > -1) Then m_strfldLotBrand = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotBrand)), drReader.Item(oOrdinals.FieldfldLotBrand), Nothing)
        If (oOrdinals.FieldfldLotNLISUploaded > -1) Then m_blnfldLotNLISUploaded = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotNLISUploaded)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldLotNLISUploaded))), Nothing)
        If (oOrdinals.FieldfldMSAFeedType > -1) Then m_strfldMSAFeedType = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSAFeedType)), drReader.Item(oOrdinals.FieldfldMSAFeedType), Nothing)
        If (oOrdinals.FieldfldMSANoDaysOnFeed > -1) Then m_intfldMSANoDaysOnFeed = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSANoDaysOnFeed)), New Integer?(CInt(drReader.Item(oOrdinals.FieldfldMSANoDaysOnFeed))), Nothing)
        If (oOrdinals.FieldfldMSAVendorDecCount > -1) Then m_intfldMSAVendorDecCount = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSAVendorDecCount)), New Integer?(CInt(drReader.Item(oOrdinals.FieldfldMSAVendorDecCount))), Nothing)
        If (oOrdinals.FieldfldMSAVendorDecSerial > -1) Then m_lngfldMSAVendorDecSerial = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSAVendorDecSerial)), New Long?(CLng(drReader.Item(oOrdinals.FieldfldMSAVendorDecSerial))), Nothing)
        If (oOrdinals.FieldfldMSANVDSNPrefix > -1) Then m_strfldMSANVDSNPrefix = If(Not (drReader.IsDBNull(oOrdinals.FieldfldMSANVDSNPrefix)), drReader.Item(oOrdinals.FieldfldMSANVDSNPrefix), Nothing)
        If (oOrdinals.FieldfldLotLineNo > -1) Then m_intfldLotLineNo = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotLineNo)), New Integer?(CInt(drReader.Item(oOrdinals.FieldfldLotLineNo))), Nothing)
        If (oOrdinals.FieldfldEnableHideCredit > -1) Then m_blnfldEnableHideCredit = If(Not (drReader.IsDBNull(oOrdinals.FieldfldEnableHideCredit)), New Boolean?(CBool(drReader.Item(oOrdinals.FieldfldEnableHideCredit))), Nothing)
        ' The vendor and owner columns use the same guards as the lot columns, so a query that
        ' leaves them out simply leaves these fields unset.
        If (oOrdinals.FieldVendorID > -1) Then m_intVendorID = If(Not (drReader.IsDBNull(oOrdinals.FieldVendorID)), New Integer?(CInt(drReader.Item(oOrdinals.FieldVendorID))), Nothing)
        If (oOrdinals.FieldVendorPic > -1) Then m_strVendorPic = If(Not (drReader.IsDBNull(oOrdinals.FieldVendorPic)), drReader.Item(oOrdinals.FieldVendorPic), Nothing)
        If (oOrdinals.FieldVendorMSA > -1) Then m_strVendorMSA = If(Not (drReader.IsDBNull(oOrdinals.FieldVendorMSA)), drReader.Item(oOrdinals.FieldVendorMSA), Nothing)
        If (oOrdinals.FieldVendorLPANo > -1) Then m_strVendorLPANo = If(Not (drReader.IsDBNull(oOrdinals.FieldVendorLPANo)), drReader.Item(oOrdinals.FieldVendorLPANo), Nothing)
        If (oOrdinals.FieldOwnerLPANo > -1) Then m_strOwnerLPANo = If(Not (drReader.IsDBNull(oOrdinals.FieldOwnerLPANo)), drReader.Item(oOrdinals.FieldOwnerLPANo), Nothing)
        If (oOrdinals.FieldfldLotScheduleID > -1) Then m_lngfldLotScheduleID = If(Not (drReader.IsDBNull(oOrdinals.FieldfldLotScheduleID)), New Long?(CLng(drReader.Item(oOrdinals.FieldfldLotScheduleID))), Nothing)
        ' A NULL import date becomes Nothing, and a stored value is converted with CDate into a
        ' Date?.
        If (oOrdinals.FieldLotImportedDate > -1) Then m_dLotImportedDate = If(Not (drReader.IsDBNull(oOrdinals.FieldLotImportedDate)), New Date?(CDate(drReader.Item(oOrdinals.FieldLotImportedDate))), Nothing)
        If (oOrdinals.FieldfldOperatorCode > -1) Then m_intfldOperatorCode = If(Not (drReader.IsDBNull(oOrdinals.FieldfldOperatorCode)), New Integer?(CInt(drReader.Item(oOrdinals.FieldfldOperatorCode))), Nothing)
        If (oOrdinals.FieldServiceOrderID > -1) Then m_lngServiceOrderID = If(Not (drReader.IsDBNull(oOrdinals.FieldServiceOrderID)), New Long?(CLng(drReader.Item(oOrdinals.FieldServiceOrderID))), Nothing)
        If (oOrdinals.FieldCarcaseOrderID > -1) Then m_lngCarcaseOrderID = If(Not (drReader.IsDBNull(oOrdinals.FieldCarcaseOrderID)), New Long?(CLng(drReader.Item(oOrdinals.FieldCarcaseOrderID))), Nothing)
        ' Last column read. Any column added to the result set needs its own guarded line here and
        ' a matching ordinal, or it is ignored.
        If (oOrdinals.FieldExternalID > -1) Then m_strExternalID = If(Not (drReader.IsDBNull(oOrdinals.FieldExternalID)), drReader.Item(oOrdinals.FieldExternalID), Nothing)
    End Sub

#End Region

#Region " Events "

#Region " Property Changed "

    ''' <summary>
    ''' Protected, so only this class and derived classes raise the event, normally after a backing
    ''' field changes. The name is passed through unchecked, so it must match the property's name
    ''' exactly for bindings to refresh.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        ' Passes Me as the sender. In Visual Basic, RaiseEvent does nothing when no handler is
        ' attached, so no null check is needed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

#End Region
End Class

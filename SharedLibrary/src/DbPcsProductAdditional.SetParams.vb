' Copies the in-memory fields of a product-additional record into a SQL command's parameters or
' into a DataRow, so that database writes and cached rows carry the same values. Every mapping
' works by position, not by name. The command's parameters and the row's columns must be laid out
' in exactly the order used here. In each mapping, slot 0 carries the record's ID. Fields holding
' Nothing become DBNull.Value, so unset values reach SQL Server or the DataTable as NULL rather
' than being left out.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbPcsProductAdditional
    Implements System.ComponentModel.INotifyPropertyChanged

    ''
    '' Helper routines to reduce repetitive code - typically not called directly by UI code
    ''
    Protected Sub SetParamsInsert(ByVal scCommand As SqlClient.SqlCommand)

        ' The ID is written as is with no Nothing check, so slot 0 is always filled. The command's
        ' parameter 0 must be the ID parameter, because the index is not checked against a
        ' parameter name.
        scCommand.Parameters(0).Value = m_gProductAdditionalID

        ' SqlClient treats a parameter whose Value is Nothing as not supplied, rather than as
        ' NULL. Each field is therefore tested and replaced by DBNull.Value. The If() returns
        ' Object, so a present value is stored boxed, with its own type.
        scCommand.Parameters(1).Value = If(m_dProductLogDateTime Is Nothing, DBNull.Value, m_dProductLogDateTime)

        scCommand.Parameters(2).Value = If(m_strProductCode Is Nothing, DBNull.Value, m_strProductCode)

        ' For example, if m_decFreightCost holds no value, parameter 3 gets DBNull.Value and the
        ' freight cost column is written as NULL. If it holds 12.50, that value is passed through.
        scCommand.Parameters(3).Value = If(m_decFreightCost Is Nothing, DBNull.Value, m_decFreightCost)

        scCommand.Parameters(4).Value = If(m_intProductCoOLPercentage Is Nothing, DBNull.Value, m_intProductCoOLPercentage)

        scCommand.Parameters(5).Value = If(m_strProductCoOLDescription Is Nothing, DBNull.Value, m_strProductCoOLDescription)

        scCommand.Parameters(6).Value = If(m_blnProductCoOLLogo Is Nothing, DBNull.Value, m_blnProductCoOLLogo)

        scCommand.Parameters(7).Value = If(m_strProductAdditionalLabelName1 Is Nothing, DBNull.Value, m_strProductAdditionalLabelName1)

        scCommand.Parameters(8).Value = If(m_strProductAdditionalLabelName2 Is Nothing, DBNull.Value, m_strProductAdditionalLabelName2)

        scCommand.Parameters(9).Value = If(m_dProductCreated Is Nothing, DBNull.Value, m_dProductCreated)

        scCommand.Parameters(10).Value = If(m_decVehicleID Is Nothing, DBNull.Value, m_decVehicleID)

        scCommand.Parameters(11).Value = If(m_decProductWastePercentage Is Nothing, DBNull.Value, m_decProductWastePercentage)

        scCommand.Parameters(12).Value = If(m_blnProductPurchaseWB Is Nothing, DBNull.Value, m_blnProductPurchaseWB)

        scCommand.Parameters(13).Value = If(m_blnProductEnableSelection Is Nothing, DBNull.Value, m_blnProductEnableSelection)

        ' Strings follow the same rule. Only Nothing becomes NULL, and an empty string is passed
        ' through as a value.
        scCommand.Parameters(14).Value = If(m_strProductOrderType Is Nothing, DBNull.Value, m_strProductOrderType)

        scCommand.Parameters(15).Value = If(m_blnProductTraceble Is Nothing, DBNull.Value, m_blnProductTraceble)

        scCommand.Parameters(16).Value = If(m_strProductPurchaseGLCode Is Nothing, DBNull.Value, m_strProductPurchaseGLCode)

        scCommand.Parameters(17).Value = If(m_blnProductPackagingPod Is Nothing, DBNull.Value, m_blnProductPackagingPod)

        scCommand.Parameters(18).Value = If(m_blnProductPackagingTray Is Nothing, DBNull.Value, m_blnProductPackagingTray)

        scCommand.Parameters(19).Value = If(m_blnProductPackagingFilm Is Nothing, DBNull.Value, m_blnProductPackagingFilm)

        scCommand.Parameters(20).Value = If(m_strProductBinNo Is Nothing, DBNull.Value, m_strProductBinNo)

        scCommand.Parameters(21).Value = If(m_decProductCostPrice Is Nothing, DBNull.Value, m_decProductCostPrice)

        scCommand.Parameters(22).Value = If(m_blnProductPOZeroValue Is Nothing, DBNull.Value, m_blnProductPOZeroValue)

        ' The integer, decimal, boolean, date and string fields all share the same
        ' Nothing-to-DBNull rule. Only the index ties each field to its parameter.
        scCommand.Parameters(23).Value = If(m_lngProductDefaultLocationID Is Nothing, DBNull.Value, m_lngProductDefaultLocationID)

        scCommand.Parameters(24).Value = If(m_decProductOnCost Is Nothing, DBNull.Value, m_decProductOnCost)

        scCommand.Parameters(25).Value = If(m_decProductPackPerBag Is Nothing, DBNull.Value, m_decProductPackPerBag)

        scCommand.Parameters(26).Value = If(m_blnProductAtriaSync Is Nothing, DBNull.Value, m_blnProductAtriaSync)

        scCommand.Parameters(27).Value = If(m_blnProductPrintLabel Is Nothing, DBNull.Value, m_blnProductPrintLabel)

        scCommand.Parameters(28).Value = If(m_strProductBagSize Is Nothing, DBNull.Value, m_strProductBagSize)

        scCommand.Parameters(29).Value = If(m_decProductAveWeight Is Nothing, DBNull.Value, m_decProductAveWeight)

        scCommand.Parameters(30).Value = If(m_blnProductOrganic Is Nothing, DBNull.Value, m_blnProductOrganic)

        scCommand.Parameters(31).Value = If(m_intProductPriority Is Nothing, DBNull.Value, m_intProductPriority)

        scCommand.Parameters(32).Value = If(m_decProductStarRating Is Nothing, DBNull.Value, m_decProductStarRating)

        ' This is the last slot written, so the command needs at least 34 parameters. A shorter
        ' collection makes the indexer throw before the command runs. Adding a field means adding
        ' a parameter at the matching position in the command as well as a line here.
        scCommand.Parameters(33).Value = If(m_blnProductIsContainer Is Nothing, DBNull.Value, m_blnProductIsContainer)

    End Sub

    ''' <summary>
    ''' Fills the same 34 slots, in the same order and with the same null handling as
    ''' SetParamsInsert. Whatever builds the update command must therefore use this layout.
    ''' Reordering a field here without doing the same in the insert routine and the row routine
    ''' would leave the three out of step.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlClient.SqlCommand)

        ' As in the insert routine, the ID goes in slot 0 unchanged. This is the only value that
        ' identifies which record the command acts on.
        scCommand.Parameters(0).Value = m_gProductAdditionalID

        ' From here on, each line mirrors the insert mapping index for index.
        scCommand.Parameters(1).Value = If(m_dProductLogDateTime Is Nothing, DBNull.Value, m_dProductLogDateTime)

        scCommand.Parameters(2).Value = If(m_strProductCode Is Nothing, DBNull.Value, m_strProductCode)

        scCommand.Parameters(3).Value = If(m_decFreightCost Is Nothing, DBNull.Value, m_decFreightCost)

        scCommand.Parameters(4).Value = If(m_intProductCoOLPercentage Is Nothing, DBNull.Value, m_intProductCoOLPercentage)

        scCommand.Parameters(5).Value = If(m_strProductCoOLDescription Is Nothing, DBNull.Value, m_strProductCoOLDescription)

        scCommand.Parameters(6).Value = If(m_blnProductCoOLLogo Is Nothing, DBNull.Value, m_blnProductCoOLLogo)

        scCommand.Parameters(7).Value = If(m_strProductAdditionalLabelName1 Is Nothing, DBNull.Value, m_strProductAdditionalLabelName1)

        scCommand.Parameters(8).Value = If(m_strProductAdditionalLabelName2 Is Nothing, DBNull.Value, m_strProductAdditionalLabelName2)

        scCommand.Parameters(9).Value = If(m_dProductCreated Is Nothing, DBNull.Value, m_dProductCreated)

        scCommand.Parameters(10).Value = If(m_decVehicleID Is Nothing, DBNull.Value, m_decVehicleID)

        scCommand.Parameters(11).Value = If(m_decProductWastePercentage Is Nothing, DBNull.Value, m_decProductWastePercentage)

        scCommand.Parameters(12).Value = If(m_blnProductPurchaseWB Is Nothing, DBNull.Value, m_blnProductPurchaseWB)

        scCommand.Parameters(13).Value = If(m_blnProductEnableSelection Is Nothing, DBNull.Value, m_blnProductEnableSelection)

        scCommand.Parameters(14).Value = If(m_strProductOrderType Is Nothing, DBNull.Value, m_strProductOrderType)

        scCommand.Parameters(15).Value = If(m_blnProductTraceble Is Nothing, DBNull.Value, m_blnProductTraceble)

        scCommand.Parameters(16).Value = If(m_strProductPurchaseGLCode Is Nothing, DBNull.Value, m_strProductPurchaseGLCode)

        scCommand.Parameters(17).Value = If(m_blnProductPackagingPod Is Nothing, DBNull.Value, m_blnProductPackagingPod)

        scCommand.Parameters(18).Value = If(m_blnProductPackagingTray Is Nothing, DBNull.Value, m_blnProductPackagingTray)

        scCommand.Parameters(19).Value = If(m_blnProductPackagingFilm Is Nothing, DBNull.Value, m_blnProductPackagingFilm)

        scCommand.Parameters(20).Value = If(m_strProductBinNo Is Nothing, DBNull.Value, m_strProductBinNo)

        scCommand.Parameters(21).Value = If(m_decProductCostPrice Is Nothing, DBNull.Value, m_decProductCostPrice)

        scCommand.Parameters(22).Value = If(m_blnProductPOZeroValue Is Nothing, DBNull.Value, m_blnProductPOZeroValue)

        scCommand.Parameters(23).Value = If(m_lngProductDefaultLocationID Is Nothing, DBNull.Value, m_lngProductDefaultLocationID)

        scCommand.Parameters(24).Value = If(m_decProductOnCost Is Nothing, DBNull.Value, m_decProductOnCost)

        scCommand.Parameters(25).Value = If(m_decProductPackPerBag Is Nothing, DBNull.Value, m_decProductPackPerBag)

        scCommand.Parameters(26).Value = If(m_blnProductAtriaSync Is Nothing, DBNull.Value, m_blnProductAtriaSync)

        scCommand.Parameters(27).Value = If(m_blnProductPrintLabel Is Nothing, DBNull.Value, m_blnProductPrintLabel)

        scCommand.Parameters(28).Value = If(m_strProductBagSize Is Nothing, DBNull.Value, m_strProductBagSize)

        scCommand.Parameters(29).Value = If(m_decProductAveWeight Is Nothing, DBNull.Value, m_decProductAveWeight)

        scCommand.Parameters(30).Value = If(m_blnProductOrganic Is Nothing, DBNull.Value, m_blnProductOrganic)

        scCommand.Parameters(31).Value = If(m_intProductPriority Is Nothing, DBNull.Value, m_intProductPriority)

        scCommand.Parameters(32).Value = If(m_decProductStarRating Is Nothing, DBNull.Value, m_decProductStarRating)

        ' Slot 33 closes the update mapping. As with insert, a command with fewer parameters
        ' throws here.
        scCommand.Parameters(33).Value = If(m_blnProductIsContainer Is Nothing, DBNull.Value, m_blnProductIsContainer)

    End Sub

    ''' <summary>
    ''' Only the ID is needed, so the delete command may hold a single parameter. Nothing else in
    ''' the object is read.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlClient.SqlCommand)

        ' A delete command whose first parameter is not the ID would be given the ID in the wrong
        ' place.
        scCommand.Parameters(0).Value = m_gProductAdditionalID

    End Sub

    ''' <summary>
    ''' Writes the current field values into a DataRow by column ordinal, using the same order as
    ''' the command parameters. A cached table can then be brought in line with what was just saved.
    ''' The row's table must have at least 35 columns, and each column's type must accept the value
    ''' placed in it.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        ' Column 0 receives the ID directly, matching parameter 0 of the commands.
        drRow(0) = m_gProductAdditionalID
        ' Nothing is again turned into DBNull.Value, so a field that was saved as NULL also reads
        ' as DBNull in the cached row. Code that checks the row then sees the same empty state as
        ' the database.
        drRow(1) = If(m_dProductLogDateTime Is Nothing, DBNull.Value, m_dProductLogDateTime)
        drRow(2) = If(m_strProductCode Is Nothing, DBNull.Value, m_strProductCode)
        drRow(3) = If(m_decFreightCost Is Nothing, DBNull.Value, m_decFreightCost)
        drRow(4) = If(m_intProductCoOLPercentage Is Nothing, DBNull.Value, m_intProductCoOLPercentage)
        drRow(5) = If(m_strProductCoOLDescription Is Nothing, DBNull.Value, m_strProductCoOLDescription)
        drRow(6) = If(m_blnProductCoOLLogo Is Nothing, DBNull.Value, m_blnProductCoOLLogo)
        drRow(7) = If(m_strProductAdditionalLabelName1 Is Nothing, DBNull.Value, m_strProductAdditionalLabelName1)
        drRow(8) = If(m_strProductAdditionalLabelName2 Is Nothing, DBNull.Value, m_strProductAdditionalLabelName2)
        drRow(9) = If(m_dProductCreated Is Nothing, DBNull.Value, m_dProductCreated)
        ' m_decVehicleID goes to column 10, the same position as parameter 10.
        drRow(10) = If(m_decVehicleID Is Nothing, DBNull.Value, m_decVehicleID)
        drRow(11) = If(m_decProductWastePercentage Is Nothing, DBNull.Value, m_decProductWastePercentage)
        drRow(12) = If(m_blnProductPurchaseWB Is Nothing, DBNull.Value, m_blnProductPurchaseWB)
        drRow(13) = If(m_blnProductEnableSelection Is Nothing, DBNull.Value, m_blnProductEnableSelection)
        drRow(14) = If(m_strProductOrderType Is Nothing, DBNull.Value, m_strProductOrderType)
        drRow(15) = If(m_blnProductTraceble Is Nothing, DBNull.Value, m_blnProductTraceble)
        drRow(16) = If(m_strProductPurchaseGLCode Is Nothing, DBNull.Value, m_strProductPurchaseGLCode)
        drRow(17) = If(m_blnProductPackagingPod Is Nothing, DBNull.Value, m_blnProductPackagingPod)
        drRow(18) = If(m_blnProductPackagingTray Is Nothing, DBNull.Value, m_blnProductPackagingTray)
        drRow(19) = If(m_blnProductPackagingFilm Is Nothing, DBNull.Value, m_blnProductPackagingFilm)
        drRow(20) = If(m_strProductBinNo Is Nothing, DBNull.Value, m_strProductBinNo)
        drRow(21) = If(m_decProductCostPrice Is Nothing, DBNull.Value, m_decProductCostPrice)
        drRow(22) = If(m_blnProductPOZeroValue Is Nothing, DBNull.Value, m_blnProductPOZeroValue)
        ' The long-typed location field is copied unchanged when it has a value, so the column
        ' must accept that numeric type.
        drRow(23) = If(m_lngProductDefaultLocationID Is Nothing, DBNull.Value, m_lngProductDefaultLocationID)
        drRow(24) = If(m_decProductOnCost Is Nothing, DBNull.Value, m_decProductOnCost)
        drRow(25) = If(m_decProductPackPerBag Is Nothing, DBNull.Value, m_decProductPackPerBag)
        drRow(26) = If(m_blnProductAtriaSync Is Nothing, DBNull.Value, m_blnProductAtriaSync)
        drRow(27) = If(m_blnProductPrintLabel Is Nothing, DBNull.Value, m_blnProductPrintLabel)
        drRow(28) = If(m_strProductBagSize Is Nothing, DBNull.Value, m_strProductBagSize)
        drRow(29) = If(m_decProductAveWeight Is Nothing, DBNull.Value, m_decProductAveWeight)
        drRow(30) = If(m_blnProductOrganic Is Nothing, DBNull.Value, m_blnProductOrganic)
        drRow(31) = If(m_intProductPriority Is Nothing, DBNull.Value, m_intProductPriority)
        drRow(32) = If(m_decProductStarRating Is Nothing, DBNull.Value, m_decProductStarRating)
        ' Column 33 is the last field shared with the command mappings.
        drRow(33) = If(m_blnProductIsContainer Is Nothing, DBNull.Value, m_blnProductIsContainer)
        ' Column 34 exists only in the row and has no command parameter. It records the object's
        ' dirty flag, so the cached row can show whether the object had unsaved changes when it
        ' was merged. The flag is copied with no Nothing check.
        drRow(34) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Sets only the key column of the row, matching SetParamsDelete. The other columns keep
    ''' whatever they already held.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        ' The ID goes to column 0, the same key position the merge routine uses.
        drRow(0) = m_gProductAdditionalID
    End Sub

End Class

' Builds the SQL commands and helpers for synchronising the [Kill] table in bulk from a [#Source]
' temporary table, and for reading Kill rows back through a data reader. CreateBulkMerge and
' CreateBulkDelete both pair rows on fldKillNumber, so the caller must fill #Source on the same
' connection and transaction before running either command. The merge returns one row per affected
' record, and the caller can tie each row back to its input through __RecordIndex__ and tally the
' actions into a Changes value. Ordinals resolves reader column positions by name once, so that
' row reading can use indexes instead of repeated name lookups.
Imports System.Data.SqlClient

Partial Public Class DbPcsKill
    Implements Global.System.ComponentModel.INotifyPropertyChanged

#Region "Constants"
#End Region

#Region "Variables"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Composes a single MERGE batch whose WHEN clauses depend on the three flags. At least one
    ''' flag must be set, because T-SQL rejects a MERGE with no WHEN clause. When
    ''' astrPartitionFields is used with blnDelete, the caller must add one parameter per field,
    ''' named "@" plus the raw field name, before executing. The command is created without
    ''' parameters and without running anything.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, _
                                              blnUpdate As Boolean, _
                                              blnDelete As Boolean, _
                                              astrPartitionFields As String(), _
                                              scConnection As SqlConnection, _
                                              stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String
        ' The @Output table variable collects what the OUTPUT clause emits, so the batch can
        ' return it through a plain SELECT at the end. The ON test treats two NULL keys as equal.
        ' Rows with a NULL fldKillNumber on both sides therefore pair with each other instead of
        ' being inserted or deleted.
        strSQL = "DECLARE @Output TABLE([fldKillNumber] BIGINT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
                 "MERGE INTO [Kill] AS d" & vbNewLine & _
                 "USING [#Source] AS s" & vbNewLine & _
                 "ON (((d.[fldKillNumber] IS NOT NULL AND s.[fldKillNumber] IS NOT NULL AND d.[fldKillNumber] = s.[fldKillNumber]) OR (d.[fldKillNumber] IS NULL AND s.[fldKillNumber] IS NULL)))" & vbNewLine
        ' A Nothing array and an empty array both skip the partition clause, leaving the match on
        ' the key alone.
        If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
            ' The clause is appended straight after the ON line, so it narrows the join. For
            ' fields {"A","B"} it adds "AND (d.[A] = s.[A]) AND (s.[B] = d.[B])"; the order is
            ' actually d then s for each. A row then matches only when its key and every partition
            ' column agree.
            strSQL &= "AND (" & _
                      String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & _
                      ")" & _
                      vbNewLine
        End If
        ' fldKillNumber is absent from the insert column list, so the database supplies it. OUTPUT
        ' INSERTED.[fldKillNumber] is how the caller learns the new value. The VALUES list must
        ' stay in the same order and length as the column list.
        If (blnInsert) Then
            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQL &= "    THEN INSERT ([fldKillNLISNo], [fldKillDate], [fldKillWeight], [fldKillFatScore], [fldOperatorCode], [fldKillNLISExported], [fldRFID], [fldGradeCode], [fldBruiseRight], [fldBruiseLeft], [fldBodyNo], [fldMSAOSS], [fldMSAFatDist], [fldMSAHumpHeight], [fldMSADNABarcode], [fldMSAMeatColour], [fldMSAPHU], [fldMSAAUSMB], [fldMSAMB], [fldKillTrim], [fldKillDentition], [fldKillNote], [fldPriceAdjust], [fldMuscleScore], [fldLotID], [fldKillRightSideWeight], [fldKillLeftSideWeight], [fldMSABoningGroup], [fldEarTag], [fldKillNLISUploadNo], [fldKillLeftCondemedReason], [fldKillLeftCondemed], [fldKillRightCondemedReason], [fldKillRightCondemed], [fldKillTailtag], [fldKillTareWeight], [fldKillDataModified], [fldMSAGradeCode], [fldMSARib], [fldMSARibFat], [fldMSAEMA], [fldMSAFatColour], [fldMSALoinTemp], [fldMSAGrader], [fldKillSex], [fldMSAChainNo], [fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAButtShape], [fldMSAWeightClass], [fldMSAIndex], [fldMSAFatClass], [fldKillDamageNote], [fldKillDestinationID], [fldKillLiveWgt], [KillRFIDRight], [KillRFIDLeft], [fldKillStampHalal], [fldKillStampAA], [fldKillGroupCode])" & vbNewLine
            strSQL &= "    VALUES (s.[fldKillNLISNo], s.[fldKillDate], s.[fldKillWeight], s.[fldKillFatScore], s.[fldOperatorCode], s.[fldKillNLISExported], s.[fldRFID], s.[fldGradeCode], s.[fldBruiseRight], s.[fldBruiseLeft], s.[fldBodyNo], s.[fldMSAOSS], s.[fldMSAFatDist], s.[fldMSAHumpHeight], s.[fldMSADNABarcode], s.[fldMSAMeatColour], s.[fldMSAPHU], s.[fldMSAAUSMB], s.[fldMSAMB], s.[fldKillTrim], s.[fldKillDentition], s.[fldKillNote], s.[fldPriceAdjust], s.[fldMuscleScore], s.[fldLotID], s.[fldKillRightSideWeight], s.[fldKillLeftSideWeight], s.[fldMSABoningGroup], s.[fldEarTag], s.[fldKillNLISUploadNo], s.[fldKillLeftCondemedReason], s.[fldKillLeftCondemed], s.[fldKillRightCondemedReason], s.[fldKillRightCondemed], s.[fldKillTailtag], s.[fldKillTareWeight], s.[fldKillDataModified], s.[fldMSAGradeCode], s.[fldMSARib], s.[fldMSARibFat], s.[fldMSAEMA], s.[fldMSAFatColour], s.[fldMSALoinTemp], s.[fldMSAGrader], s.[fldKillSex], s.[fldMSAChainNo], s.[fldMSAHidePullerDamage], s.[fldMSAFailMisc], s.[fldMSAButtShape], s.[fldMSAWeightClass], s.[fldMSAIndex], s.[fldMSAFatClass], s.[fldKillDamageNote], s.[fldKillDestinationID], s.[fldKillLiveWgt], s.[KillRFIDRight], s.[KillRFIDLeft], s.[fldKillStampHalal], s.[fldKillStampAA], s.[fldKillGroupCode])" & vbNewLine
        End If
        ' Deleting removes target rows that no source row matched, so #Source must hold the
        ' complete wanted set, within a partition if one is given.
        If (blnDelete) Then
            ' With partition fields, only target rows whose partition columns equal the supplied
            ' parameter values may be deleted. Rows in other partitions are left alone even though
            ' #Source has no match for them.
            If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
                ' Field names are escaped on the column side, but the parameter name is built from
                ' the raw string. A field such as "Lot ID" would therefore yield an invalid
                ' parameter token.
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & _
                          String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & _
                          ")" & _
                          vbNewLine
            Else
                ' Without partitions, every [Kill] row absent from #Source is deleted.
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strSQL &= "    THEN DELETE" & vbNewLine
        End If
        ' Updates are limited to matched rows whose modified-flag column equals 1. Matched rows
        ' with any other value, or NULL, are left unchanged and produce no output row.
        If (blnUpdate) Then
            ' The flag column name is not qualified with s. or d. It must therefore resolve to
            ' exactly one of the two tables, in practice a column that exists in #Source only.
            strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSQL &= "    THEN UPDATE SET d.[fldKillNLISNo] = s.[fldKillNLISNo], d.[fldKillDate] = s.[fldKillDate], d.[fldKillWeight] = s.[fldKillWeight], d.[fldKillFatScore] = s.[fldKillFatScore], d.[fldOperatorCode] = s.[fldOperatorCode], d.[fldKillNLISExported] = s.[fldKillNLISExported], d.[fldRFID] = s.[fldRFID], d.[fldGradeCode] = s.[fldGradeCode], d.[fldBruiseRight] = s.[fldBruiseRight], d.[fldBruiseLeft] = s.[fldBruiseLeft], d.[fldBodyNo] = s.[fldBodyNo], d.[fldMSAOSS] = s.[fldMSAOSS], d.[fldMSAFatDist] = s.[fldMSAFatDist], d.[fldMSAHumpHeight] = s.[fldMSAHumpHeight], d.[fldMSADNABarcode] = s.[fldMSADNABarcode], d.[fldMSAMeatColour] = s.[fldMSAMeatColour], d.[fldMSAPHU] = s.[fldMSAPHU], d.[fldMSAAUSMB] = s.[fldMSAAUSMB], d.[fldMSAMB] = s.[fldMSAMB], d.[fldKillTrim] = s.[fldKillTrim], d.[fldKillDentition] = s.[fldKillDentition], d.[fldKillNote] = s.[fldKillNote], d.[fldPriceAdjust] = s.[fldPriceAdjust], d.[fldMuscleScore] = s.[fldMuscleScore], d.[fldLotID] = s.[fldLotID], d.[fldKillRightSideWeight] = s.[fldKillRightSideWeight], d.[fldKillLeftSideWeight] = s.[fldKillLeftSideWeight], d.[fldMSABoningGroup] = s.[fldMSABoningGroup], d.[fldEarTag] = s.[fldEarTag], d.[fldKillNLISUploadNo] = s.[fldKillNLISUploadNo], d.[fldKillLeftCondemedReason] = s.[fldKillLeftCondemedReason], d.[fldKillLeftCondemed] = s.[fldKillLeftCondemed], d.[fldKillRightCondemedReason] = s.[fldKillRightCondemedReason], d.[fldKillRightCondemed] = s.[fldKillRightCondemed], d.[fldKillTailtag] = s.[fldKillTailtag], d.[fldKillTareWeight] = s.[fldKillTareWeight], d.[fldKillDataModified] = s.[fldKillDataModified], d.[fldMSAGradeCode] = s.[fldMSAGradeCode], d.[fldMSARib] = s.[fldMSARib], d.[fldMSARibFat] = s.[fldMSARibFat], d.[fldMSAEMA] = s.[fldMSAEMA], d.[fldMSAFatColour] = s.[fldMSAFatColour], d.[fldMSALoinTemp] = s.[fldMSALoinTemp], d.[fldMSAGrader] = s.[fldMSAGrader], d.[fldKillSex] = s.[fldKillSex], d.[fldMSAChainNo] = s.[fldMSAChainNo], d.[fldMSAHidePullerDamage] = s.[fldMSAHidePullerDamage], d.[fldMSAFailMisc] = s.[fldMSAFailMisc], d.[fldMSAButtShape] = s.[fldMSAButtShape], d.[fldMSAWeightClass] = s.[fldMSAWeightClass], d.[fldMSAIndex] = s.[fldMSAIndex], d.[fldMSAFatClass] = s.[fldMSAFatClass], d.[fldKillDamageNote] = s.[fldKillDamageNote], d.[fldKillDestinationID] = s.[fldKillDestinationID], d.[fldKillLiveWgt] = s.[fldKillLiveWgt], d.[KillRFIDRight] = s.[KillRFIDRight], d.[KillRFIDLeft] = s.[KillRFIDLeft], d.[fldKillStampHalal] = s.[fldKillStampHalal], d.[fldKillStampAA] = s.[fldKillStampAA], d.[fldKillGroupCode] = s.[fldKillGroupCode]" & vbNewLine
        End If
        ' $action yields INSERT, UPDATE or DELETE for each affected row. On a DELETE row,
        ' INSERTED.[fldKillNumber] and s.[__RecordIndex__] are NULL, because there is no inserted
        ' row and no source row. #Source must carry a [__RecordIndex__] column for this line to
        ' compile.
        strSQL &= "OUTPUT INSERTED.[fldKillNumber], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        ' The final SELECT is what the reader sees. Its columns are, in order: the key, the action
        ' and the record index.
        strSQL &= "SELECT * FROM @Output"
        ' The command is enlisted in stTransaction, which must belong to scConnection, or
        ' SqlClient raises an error when the command executes.
        Return (New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT})
    End Function

    ''' <summary>
    ''' Deletes every [Kill] row whose key matches a key in #Source, using the same NULL-equals-NULL
    ''' rule as the merge. Partition columns play no part here.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String
        ' The INNER JOIN restricts the delete to matched rows, and deleting through the alias d
        ' affects only [Kill], never #Source. If the source holds duplicate keys, each target row
        ' is still deleted once.
        strSQL = "DELETE d" & vbNewLine & "FROM [Kill] d" & vbNewLine & "INNER JOIN [#Source] s ON (((d.[fldKillNumber] IS NOT NULL AND s.[fldKillNumber] IS NOT NULL AND d.[fldKillNumber] = s.[fldKillNumber]) OR (d.[fldKillNumber] IS NULL AND s.[fldKillNumber] IS NULL)))"
        Return (New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT})
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket inside it, so the name cannot end
    ''' the identifier early. For example, "a]b" becomes "[a]]b]". A Nothing name throws when
    ''' Replace is called.
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String
        Return ("[" & strName.Replace("]", "]]") & "]")
    End Function

    ''' <summary>
    ''' Reports the m_blnIsDirty flag as it stands. Nothing in this file sets or clears it.
    ''' </summary>
    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return (m_blnIsDirty)
        End Get
    End Property

    ''' <summary>
    ''' Holds the zero-based position of each Kill column in one particular reader's result set. A
    ''' value of -1 means the reader has no column with that name. An instance is valid only for
    ''' readers whose column layout matches the one it was built from.
    ''' </summary>
    Public NotInheritable Class Ordinals
        ''' <summary>
        ''' strFieldPrefix lets the same columns be found when a joined query returns them with a
        ''' prefix. The prefix is prepended as given, without lowercasing, while the reader names
        ''' are lowercased. A prefix containing capitals therefore never matches, and every field
        ''' becomes -1.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFieldNames As List(Of String)
            lstFieldNames = New List(Of String)
            ' Names are lowercased once here so each lookup below is a case-insensitive exact
            ' match. For example, a column "FldKillDate" at position 3 is stored as "fldkilldate",
            ' and FieldfldKillDate becomes 3.
            For intField As Integer = 0 To drReader.FieldCount - 1
                lstFieldNames.Add(drReader.GetName(intField).ToLower())
            Next
            ' IndexOf returns the first match. When two columns share a lowercased name, the
            ' earlier position wins, and a missing name yields -1 rather than an exception. Code
            ' reading a value by one of these indexes must check for -1 first.
            FieldfldKillNumber = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillnumber"))
            FieldfldKillNLISNo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillnlisno"))
            FieldfldKillDate = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkilldate"))
            FieldfldKillWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillweight"))
            FieldfldKillFatScore = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillfatscore"))
            FieldfldOperatorCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldoperatorcode"))
            FieldfldKillNLISExported = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillnlisexported"))
            FieldfldRFID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldrfid"))
            FieldfldGradeCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldgradecode"))
            FieldfldBruiseRight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldbruiseright"))
            FieldfldBruiseLeft = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldbruiseleft"))
            FieldfldBodyNo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldbodyno"))
            FieldfldMSAOSS = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsaoss"))
            FieldfldMSAFatDist = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsafatdist"))
            FieldfldMSAHumpHeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsahumpheight"))
            FieldfldMSADNABarcode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsadnabarcode"))
            FieldfldMSAMeatColour = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsameatcolour"))
            FieldfldMSAPHU = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsaphu"))
            FieldfldMSAAUSMB = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsaausmb"))
            FieldfldMSAMB = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsamb"))
            FieldfldKillTrim = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkilltrim"))
            FieldfldKillDentition = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkilldentition"))
            FieldfldKillNote = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillnote"))
            FieldfldPriceAdjust = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldpriceadjust"))
            FieldfldMuscleScore = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmusclescore"))
            FieldfldLotID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotid"))
            FieldfldKillRightSideWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillrightsideweight"))
            FieldfldKillLeftSideWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillleftsideweight"))
            FieldfldMSABoningGroup = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsaboninggroup"))
            FieldfldEarTag = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldeartag"))
            FieldfldKillNLISUploadNo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillnlisuploadno"))
            FieldfldKillLeftCondemedReason = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillleftcondemedreason"))
            FieldfldKillLeftCondemed = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillleftcondemed"))
            FieldfldKillRightCondemedReason = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillrightcondemedreason"))
            FieldfldKillRightCondemed = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillrightcondemed"))
            FieldfldKillTailtag = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkilltailtag"))
            FieldfldKillTareWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkilltareweight"))
            FieldfldKillDataModified = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkilldatamodified"))
            FieldfldMSAGradeCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsagradecode"))
            FieldfldMSARib = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsarib"))
            FieldfldMSARibFat = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsaribfat"))
            FieldfldMSAEMA = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsaema"))
            FieldfldMSAFatColour = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsafatcolour"))
            FieldfldMSALoinTemp = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsalointemp"))
            FieldfldMSAGrader = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsagrader"))
            FieldfldKillSex = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillsex"))
            FieldfldMSAChainNo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsachainno"))
            FieldfldMSAHidePullerDamage = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsahidepullerdamage"))
            FieldfldMSAFailMisc = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsafailmisc"))
            FieldfldMSAButtShape = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsabuttshape"))
            FieldfldMSAWeightClass = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsaweightclass"))
            FieldfldMSAIndex = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsaindex"))
            FieldfldMSAFatClass = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsafatclass"))
            FieldfldKillDamageNote = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkilldamagenote"))
            FieldfldKillDestinationID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkilldestinationid"))
            FieldfldKillLiveWgt = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkilllivewgt"))
            FieldKillRFIDRight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "killrfidright"))
            FieldKillRFIDLeft = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "killrfidleft"))
            FieldfldKillStampHalal = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillstamphalal"))
            FieldfldKillStampAA = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillstampaa"))
            FieldfldKillGroupCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillgroupcode"))
        End Sub
        ''' <summary>
        ''' Each field holds a column position or -1. These fields are public and writable, so they
        ''' can be changed after construction.
        ''' </summary>
        Public FieldfldKillNumber As Integer
        Public FieldfldKillNLISNo As Integer
        Public FieldfldKillDate As Integer
        Public FieldfldKillWeight As Integer
        Public FieldfldKillFatScore As Integer
        Public FieldfldOperatorCode As Integer
        Public FieldfldKillNLISExported As Integer
        Public FieldfldRFID As Integer
        Public FieldfldGradeCode As Integer
        Public FieldfldBruiseRight As Integer
        Public FieldfldBruiseLeft As Integer
        Public FieldfldBodyNo As Integer
        Public FieldfldMSAOSS As Integer
        Public FieldfldMSAFatDist As Integer
        Public FieldfldMSAHumpHeight As Integer
        Public FieldfldMSADNABarcode As Integer
        Public FieldfldMSAMeatColour As Integer
        Public FieldfldMSAPHU As Integer
        Public FieldfldMSAAUSMB As Integer
        Public FieldfldMSAMB As Integer
        Public FieldfldKillTrim As Integer
        Public FieldfldKillDentition As Integer
        Public FieldfldKillNote As Integer
        Public FieldfldPriceAdjust As Integer
        Public FieldfldMuscleScore As Integer
        Public FieldfldLotID As Integer
        Public FieldfldKillRightSideWeight As Integer
        Public FieldfldKillLeftSideWeight As Integer
        Public FieldfldMSABoningGroup As Integer
        Public FieldfldEarTag As Integer
        Public FieldfldKillNLISUploadNo As Integer
        Public FieldfldKillLeftCondemedReason As Integer
        Public FieldfldKillLeftCondemed As Integer
        Public FieldfldKillRightCondemedReason As Integer
        Public FieldfldKillRightCondemed As Integer
        Public FieldfldKillTailtag As Integer
        Public FieldfldKillTareWeight As Integer
        Public FieldfldKillDataModified As Integer
        Public FieldfldMSAGradeCode As Integer
        Public FieldfldMSARib As Integer
        Public FieldfldMSARibFat As Integer
        Public FieldfldMSAEMA As Integer
        Public FieldfldMSAFatColour As Integer
        Public FieldfldMSALoinTemp As Integer
        Public FieldfldMSAGrader As Integer
        Public FieldfldKillSex As Integer
        Public FieldfldMSAChainNo As Integer
        Public FieldfldMSAHidePullerDamage As Integer
        Public FieldfldMSAFailMisc As Integer
        Public FieldfldMSAButtShape As Integer
        Public FieldfldMSAWeightClass As Integer
        Public FieldfldMSAIndex As Integer
        Public FieldfldMSAFatClass As Integer
        Public FieldfldKillDamageNote As Integer
        Public FieldfldKillDestinationID As Integer
        Public FieldfldKillLiveWgt As Integer
        Public FieldKillRFIDRight As Integer
        Public FieldKillRFIDLeft As Integer
        Public FieldfldKillStampHalal As Integer
        Public FieldfldKillStampAA As Integer
        Public FieldfldKillGroupCode As Integer
    End Class

    ''' <summary>
    ''' Counts the rows a bulk operation affected, broken down by kind. A default instance has all
    ''' four counts at zero.
    ''' </summary>
    Public Structure Changes
        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            ' Total is fixed when the structure is built and is not recomputed if a count field is
            ' later changed. For example, New Changes(2, 3, 1) gives Total 6. With Visual Basic's
            ' default overflow checking, a sum beyond Integer.MaxValue throws OverflowException.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer
    End Structure

    ''' <summary>
    ''' Counts rows by passing Nothing for the first two arguments of CreateCount. The command runs
    ''' in stTransaction when one is supplied, or with no transaction otherwise.
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scmCmd As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            ' CInt converts the scalar object to Integer. A returned Long must fit within
            ' Integer's range, or the conversion throws OverflowException.
            Return CInt((Await LoadFromScalarAsync(scmCmd)))
        End Using
    End Function

    ''' <summary>
    ''' Loads every row by passing Nothing for the first three arguments of CreateSelect. The Using
    ''' block disposes the command only after the awaited load has finished, so the command stays
    ''' alive for the whole read.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsKill))
        Using scmCmd As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return (Await LoadFromCommandListAsync(scmCmd))
        End Using
    End Function
#End Region

End Class

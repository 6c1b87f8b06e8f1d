''' <summary>
''' Reads a fixed-width claims file into MagellanRow objects and builds per-client row lists and
''' per-category paid totals from them. Rows loads the file once and caches it, and every other
''' method works from that cache. RowsForClientID filters by the SOUNDEX column and passes the
''' result through RemoveDupeReversals, which uses the nested DrugDupeDef to group rows by date of
''' service and NDC and drop matched fill/reversal pairs and repeated fills. UniqueClientIDs relies
''' on that filtered result to leave out clients with no remaining rows, while
''' WriteAccountingCategories totals all rows, unfiltered, by AccountingKey. MagellanRow parses each
''' field from fixed character positions each time it is read.
''' </summary>
Public Class MagellanClaimsFile
    Private mPath As String
    ''' <summary>
    ''' Cache of parsed rows; it stays Nothing until the first call to Rows, and after that the file
    ''' is not read again.
    ''' </summary>
    Private mRows As List(Of MagellanRow) = Nothing

    Public Sub New(pPath As String)
        mPath = pPath
    End Sub

    ''' <summary>
    ''' Lazily parses the file into one MagellanRow per line and returns the same cached list on
    ''' later calls. If the file cannot be opened, the StreamReader constructor throws before the
    ''' Try block is reached.
    ''' </summary>
    Public Function Rows() As List(Of MagellanRow)
        If mRows Is Nothing Then
            Dim oSR As New System.IO.StreamReader(mPath)
            ' Line numbers start at 1 and count only the lines that are read. DrugDupeDef and
            ' RemoveDupeReversals use them as each row's identity.
            Dim lineNumber As Integer = 1
            Try
                Dim bLine As String = oSR.ReadLine
                mRows = New List(Of MagellanRow)
                Do Until bLine Is Nothing
                    ' Reading stops at the first empty line, so any lines after a blank one are
                    ' never loaded.
                    If bLine = "" Then
                        Exit Do
                    End If
                    Dim row As New MagellanRow(bLine, lineNumber)
                    mRows.Add(row)
                    bLine = oSR.ReadLine
                    lineNumber += 1
                Loop
            Catch eX As Exception
                Throw eX
            Finally
                ' Runs whether or not parsing failed, so the file handle is released in both
                ' cases.
                oSR.Close()
            End Try
        End If
        Return mRows
    End Function

    ''' <summary>
    ''' Matches on the trimmed SOUNDEX value, then strips reversal pairs and duplicate fills for
    ''' that client. A client whose rows all cancel out gets an empty list.
    ''' </summary>
    Public Function RowsForClientID(pClientID As String) As List(Of MagellanRow)
        Dim rv As New List(Of MagellanRow)
        For Each row As MagellanRow In Rows()
            If row.SOUNDEX = pClientID Then
                rv.Add(row)
            End If
        Next
        Return RemoveDupeReversals(rv)
    End Function

    ''' <summary>
    ''' Returns the distinct client IDs in the order they first appear. Each candidate ID is checked
    ''' with RowsForClientID, so every ID scans all rows again.
    ''' </summary>
    Public Function UniqueClientIDs() As List(Of String)
        Dim rvDict As New Dictionary(Of String, String)
        Dim rv As New List(Of String)
        For Each row As MagellanRow In Rows()
            If Not rvDict.ContainsKey(row.SOUNDEX) Then
                rvDict.Add(row.SOUNDEX, "")
                rv.Add(row.SOUNDEX)
            End If
        Next
        ' Removals are collected first and applied afterwards, because rv cannot be changed while
        ' the loop is enumerating it.
        Dim noCharges As New List(Of String)
        For Each clientID As String In rv
            If RowsForClientID(clientID).Count = 0 Then
                noCharges.Add(clientID)
            End If
        Next
        For Each clientID As String In noCharges
            rv.Remove(clientID)
        Next
        Return rv
    End Function
    ''' <summary>
    ''' Groups every row, with no duplicate or reversal filtering, by AccountingKey and writes one
    ''' AcctRow line per key to pPath, sorted by key.
    ''' </summary>
    Public Sub WriteAccountingCategories(pPath As String)

        Dim oDict As New Dictionary(Of String, AcctRow)
        For Each row As MagellanRow In Rows()
            Dim key As String = row.AccountingKey
            If Not oDict.ContainsKey(key) Then
                oDict.Add(key, New AcctRow(key))
            End If
            ' Transaction code B2 counts as a reversal of the paid amount. Every other code,
            ' including an empty one, counts as a claim.
            If row.TRANSACTION_CD <> "B2" Then
                oDict(key).AddClaim(row.ADAP_PAID_AMOUNT)
            Else
                oDict(key).SubtractClaim(row.ADAP_PAID_AMOUNT)
            End If
        Next
        Dim sortedKeys As New List(Of String)(oDict.Keys)
        ' Uses the default string comparison, so the output order depends on the key text, not on
        ' the order rows appear in the file.
        sortedKeys.Sort()
        ' The StreamWriter(String) constructor creates the file or overwrites an existing one.
        Dim oSW As New System.IO.StreamWriter(pPath)
        For Each key As String In sortedKeys
            oSW.WriteLine(oDict(key).AcctLine())
        Next
        oSW.Flush()
        oSW.Close()
    End Sub

    ''' <summary>
    ''' Holds all of one client's rows that share a date of service and NDC, and decides which of
    ''' them to discard.
    ''' </summary>
    Private Class DrugDupeDef
        Public ReadOnly ServiceDate As Date
        Public ReadOnly NDC As String
        Public ReadOnly DupeRows As New List(Of MagellanRow)
        Public Sub New(pServiceDate As Date, pNDC As String)
            ServiceDate = pServiceDate
            NDC = pNDC
        End Sub
        Public Function RowIDsToDelete() As List(Of Integer)
            Dim rv As New List(Of Integer)
            For Each mr As MagellanRow In Reversals()
                ' Passing rv lets each fill be used by at most one reversal.
                Dim addend As MagellanRow = FindPairedRec(mr, rv)
                If Not addend Is Nothing Then
                    rv.Add(mr.LineNumber)
                    rv.Add(addend.LineNumber)
                End If
            Next
            ' rv now contains the reversal and the original
            ' for all properly matched fill and reversal pairs.
            ' Next we need to add to rv any fills that don't have
            ' a corresponding reversal insertion.
            Dim keepFirst As Boolean = True
            ' Reversing makes the last unpaired row in file order the one that is kept.
            DupeRows.Reverse()
            For Each dupeRow As MagellanRow In DupeRows
                If Not rv.Contains(dupeRow.LineNumber) Then
                    If keepFirst Then
                        keepFirst = False
                    Else
                        rv.Add(dupeRow.LineNumber)
                    End If
                End If
            Next
            ' Restores file order, so DupeRows is left as it was found.
            DupeRows.Reverse()
            Return rv
        End Function

        ''' <summary>
        ''' A date of service that cannot be parsed becomes Date.MinValue, so all such rows with the
        ''' same NDC share one key.
        ''' </summary>
        Public Shared Function MakeKey(mr As MagellanRow) As String
            Return mr.DATE_OF_SERVICE.ToString & mr.NDC
        End Function

        Private Function Reversals() As List(Of MagellanRow)
            Dim rv As New List(Of MagellanRow)
            For Each mr As MagellanRow In DupeRows
                ' A row counts as a reversal only when its signed quantity is negative. QUANTITY
                ' never returns 0, so every row is either a fill or a reversal.
                If mr.QUANTITY_WITH_SIGN_ADJUSTMENT < 0D Then
                    rv.Add(mr)
                End If
            Next
            Return rv
        End Function
        ''' <summary>
        ''' A fill already paired with an earlier reversal (its line number in pPaired) is passed over.
        ''' </summary>
        Private Function FindPairedRec(pReversal As MagellanRow, pPaired As List(Of Integer)) As MagellanRow
            For Each fill As MagellanRow In DupeRows
                If fill.QUANTITY_WITH_SIGN_ADJUSTMENT > 0 AndAlso Not pPaired.Contains(fill.LineNumber) Then
                    If fill.ADAP_PAID_AMOUNT_ABS = pReversal.ADAP_PAID_AMOUNT_ABS Then
                        Return fill
                    End If
                End If
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Groups the client's rows by MakeKey, gathers the line numbers each group marks for deletion,
    ''' and returns the remaining rows in their original order.
    ''' </summary>
    Private Function RemoveDupeReversals(pRowsForClient As List(Of MagellanRow)) As List(Of MagellanRow)
        Dim rowsByReversalKey As New Dictionary(Of String, DrugDupeDef)
        For Each mr As MagellanRow In pRowsForClient
            Dim key As String = DrugDupeDef.MakeKey(mr)
            If Not rowsByReversalKey.ContainsKey(key) Then
                rowsByReversalKey.Add(key, New DrugDupeDef(mr.DATE_OF_SERVICE, mr.NDC))
            End If
            rowsByReversalKey(key).DupeRows.Add(mr)
        Next
        Dim badRows As New List(Of Integer)
        For Each dupeDef As DrugDupeDef In rowsByReversalKey.Values
            For Each rowID As Integer In dupeDef.RowIDsToDelete()
                badRows.Add(rowID)
            Next
        Next
        Dim goodRows As New List(Of MagellanRow)
        For Each mr As MagellanRow In pRowsForClient
            ' Rows are matched by line number, which is unique within one file, rather than by
            ' object reference.
            If Not badRows.Contains(mr.LineNumber) Then
                goodRows.Add(mr)
            End If
        Next
        Return goodRows
    End Function
End Class

''' <summary>
''' Wraps one fixed-width line. Properties without a Try throw if the line ends before their field
''' does.
''' </summary>
Public Class MagellanRow
    Private mRow As String = ""
    Public ReadOnly LineNumber As Integer
    Public Sub New(pRow As String, pLineNumber As Integer)
        mRow = pRow
        LineNumber = pLineNumber
    End Sub
    Public ReadOnly Property SOUNDEX As String
        Get
            ' Needs at least 20 characters. A shorter line throws here, and this field is read for
            ' every row during client grouping.
            Return mRow.Substring(0, 20).Trim
        End Get
    End Property
    Public ReadOnly Property CO_FULL_PAY As String
        Get
            Return mRow.Substring(20, 2).Trim
        End Get
    End Property
    Public ReadOnly Property NDC As String
        Get
            Return mRow.Substring(22, 19).Trim
        End Get
    End Property
    ''' <summary>
    ''' Reads yyyyMMdd from positions 41–48. Non-numeric text, a short line or an invalid date all
    ''' return Nothing, which is Date.MinValue.
    ''' </summary>
    Public ReadOnly Property DATE_OF_SERVICE As Date
        Get
            Try
                Dim year As Integer = Integer.Parse(mRow.Substring(41, 4))
                Dim month As Integer = Integer.Parse(mRow.Substring(45, 2))
                Dim day As Integer = Integer.Parse(mRow.Substring(47, 2))
                Return New Date(year, month, day)
            Catch eX As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Joins 7 integer digits and 3 decimal digits, so "0000012" and "500" give 12.5. Zero and
    ''' unparseable values both become 1.
    ''' </summary>
    Public ReadOnly Property QUANTITY As Double
        Get
            Try
                Dim rv As Double = Double.Parse(mRow.Substring(49, 7) + "." + mRow.Substring(56, 3))
                If rv = 0D Then
                    rv = 1D
                End If
                Return rv
            Catch eX As Exception
                Return 1D
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Example: quantity 30 with paid amount -45.00, or with code B2, gives -30. A quantity that is
    ''' already negative keeps its sign.
    ''' </summary>
    Public ReadOnly Property QUANTITY_WITH_SIGN_ADJUSTMENT As Double
        Get
            Try
                Dim rv As Double = QUANTITY
                If rv > 0D Then
                    If (ADAP_PAID_AMOUNT < 0D) OrElse (TRANSACTION_CD = "B2") Then
                        rv = rv * -1D
                    End If
                End If
                Return Math.Round(rv, 4)
            Catch eX As Exception
                Return 1D
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Example: fund type "F", DME flag "N" and CO_FULL_PAY "02" give "F_DME_N_ADAP Secondary".
    ''' </summary>
    Public ReadOnly Property AccountingKey As String
        Get
            Return Me.FUND_TYPE + "_DME_" + DME_FLAG + "_" + Me.CalcCoPay
        End Get
    End Property
    ''' <summary>
    ''' Only the values 2 and 8 count as secondary; "08" also parses to 8. A blank or non-numeric
    ''' field leaves rv at 0, which gives primary.
    ''' </summary>
    Public ReadOnly Property CalcCoPay As String
        Get
            Dim rv As Integer = 0
            Try
                rv = Integer.Parse(CO_FULL_PAY)
            Catch eX As Exception
            End Try
            If (rv = 2) OrElse (rv = 8) Then
                Return "ADAP Secondary"
            Else
                Return "ADAP Primary"
            End If

        End Get
    End Property
    Public ReadOnly Property DRUG_BRAND As String
        Get
            Return mRow.Substring(59, 50).Trim
        End Get
    End Property
    Public ReadOnly Property ADAP_PAID_AMOUNT As Double
        Get
            Try
                ' Six whole digits and two decimals from positions 109–116, so "000123" and "45"
                ' give 123.45. A parse failure gives 0.
                Return Double.Parse(mRow.Substring(109, 6) + "." + mRow.Substring(115, 2))
            Catch eX As Exception
                Return 0D
            End Try
        End Get
    End Property
    ''' <summary>
    ''' FindPairedRec compares these values with =. Rounding puts a fill and its reversal on the
    ''' same four-decimal value.
    ''' </summary>
    Public ReadOnly Property ADAP_PAID_AMOUNT_ABS As Double
        Get
            Try
                Return Math.Round(Math.Abs(Me.ADAP_PAID_AMOUNT), 4)
            Catch eX As Exception
                Return 0D
            End Try
        End Get
    End Property
    Public ReadOnly Property FUND_TYPE As String
        Get
            Return mRow.Substring(117, 5).Trim
        End Get
    End Property
    Public ReadOnly Property MANUFACTURER As String
        Get
            Return mRow.Substring(122, 35).Trim
        End Get
    End Property
    Public ReadOnly Property CLAIMS_STATUS_CODE As String
        Get
            Return mRow.Substring(157, 1).Trim
        End Get
    End Property
    Public ReadOnly Property CHECK_DATE As Date
        Get
            Try
                ' Same yyyyMMdd layout as DATE_OF_SERVICE, read from positions 158–165.
                Dim year As Integer = Integer.Parse(mRow.Substring(158, 4))
                Dim month As Integer = Integer.Parse(mRow.Substring(162, 2))
                Dim day As Integer = Integer.Parse(mRow.Substring(164, 2))
                Return New Date(year, month, day)
            Catch eX As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property PAYMENT_REFERENCE_ID As String
        Get
            Return mRow.Substring(166, 30).Trim
        End Get
    End Property
    Public ReadOnly Property OTHER_PAYER_AMOUNT_RECOGNIZED As Double
        Get
            Try
                ' Same six-plus-two digit layout as ADAP_PAID_AMOUNT.
                Return Double.Parse(mRow.Substring(196, 6) + "." + mRow.Substring(202, 2))
            Catch eX As Exception
                Return 0D
            End Try
        End Get
    End Property
    Public ReadOnly Property TRANSACTION_ID_CROSSREFERENCE As String
        Get
            Return mRow.Substring(204, 20).Trim
        End Get
    End Property
    Public ReadOnly Property TRANSACTION_ID As String
        Get
            Return mRow.Substring(224, 20).Trim
        End Get
    End Property
    Public ReadOnly Property TRANSACTION_CD As String
        Get
            Return mRow.Substring(244, 2).Trim
        End Get
    End Property
    Public ReadOnly Property DME_FLAG As String
        Get
            Return mRow.Substring(246, 1).Trim
        End Get
    End Property
    Public ReadOnly Property PHARMACY_NAME As String
        Get
            Return mRow.Substring(247, 60).Trim
        End Get
    End Property
    Public ReadOnly Property PHARM_ADDRESS_LINE_1 As String
        Get
            Return mRow.Substring(307, 55).Trim
        End Get
    End Property
    Public ReadOnly Property PHARM_ADDRESS_LINE_2 As String
        Get
            Return mRow.Substring(362, 55).Trim
        End Get
    End Property
    Public ReadOnly Property PHARM_CITY As String
        Get
            Return mRow.Substring(417, 30).Trim
        End Get
    End Property
    Public ReadOnly Property PHARM_STATE As String
        Get
            Return mRow.Substring(447, 2).Trim
        End Get
    End Property
    Public ReadOnly Property PHARM_ZIP As String
        Get
            Return mRow.Substring(449, 10).Trim
        End Get
    End Property
    ''' <summary>
    ''' Zero becomes 1, but a parse failure or a short line returns 0. QUANTITY returns 1 in both of
    ''' those cases.
    ''' </summary>
    Public ReadOnly Property DAYS_SUPPLY As Integer
        Get
            Dim rv As Integer = 0
            Try
                rv = Integer.Parse(mRow.Substring(459, 3).Trim)
                If rv = 0 Then
                    rv = 1
                End If
            Catch eX As Exception

            End Try
            Return rv
        End Get
    End Property
    ''' <summary>
    ''' Uses the same sign rule as QUANTITY_WITH_SIGN_ADJUSTMENT. A days supply of 0 stays 0.
    ''' </summary>
    Public ReadOnly Property DAYS_SUPPLY_WITH_SIGN_ADJUSTMENT As Integer
        Get
            Dim rv As Integer = 0
            Try
                rv = Me.DAYS_SUPPLY
                If rv > 0 Then
                    If (ADAP_PAID_AMOUNT < 0D) OrElse (TRANSACTION_CD = "B2") Then
                        rv = rv * -1
                    End If
                End If
            Catch eX As Exception

            End Try
            Return rv
        End Get
    End Property
    ''' <summary>
    ''' Six whole digits and two decimals from positions 462–469. Any failure, including a line
    ''' shorter than 470 characters, returns 0.
    ''' </summary>
    Public ReadOnly Property DISPENSING_FEE As Double
        Get
            Dim rv As Double = 0.0
            Try
                rv = Double.Parse(mRow.Substring(462, 6) + "." + mRow.Substring(468, 2))
            Catch eX As Exception

            End Try
            Return rv
        End Get
    End Property
End Class

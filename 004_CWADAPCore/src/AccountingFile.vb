Imports System.Globalization

''' <summary>
''' One line of the accounting sheet: an accounting key and the total of its claims. The sheet is
''' sent out, a person writes the accounting code after each line's last comma, and it comes back.
''' </summary>
Public Class AcctRow
    Private ReadOnly mKey As String
    Private mTotal As Double = 0

    Public Sub New(pKey As String)
        mKey = pKey
    End Sub

    Public Sub AddClaim(pAmount As Double)
        mTotal += pAmount
    End Sub

    Public Sub SubtractClaim(pAmount As Double)
        mTotal -= pAmount
    End Sub

    ''' <summary>key,total, with the code column left blank.</summary>
    Public Function AcctLine() As String
        Return mKey & "," & Math.Round(mTotal, 2).ToString("0.00", CultureInfo.InvariantCulture) & ","
    End Function
End Class

''' <summary>Reads an accounting sheet as it comes back, with a code on each line.</summary>
Public Class AcctFileManager
    Private ReadOnly mCodes As New Dictionary(Of String, String)

    Public Sub New(pPath As String)
        For Each line As String In File.ReadAllLines(pPath)
            If line.Trim = "" Then Continue For
            Dim fields As String() = line.Split(","c)
            mCodes(fields(0)) = If(fields.Length > 2, fields(2).Trim, "")
        Next
    End Sub

    ''' <summary>True once every line has its code.</summary>
    Public Function ReadyForProcessing() As Boolean
        Return mCodes.Values.All(Function(c) c <> "")
    End Function

    Public Function GetAccountingCode(pKey As String, pAmount As Double, pIsFill As Boolean) As String
        If Not mCodes.ContainsKey(pKey) Then Throw New Exception("The accounting sheet has no line for " & pKey)
        Return mCodes(pKey)
    End Function
End Class

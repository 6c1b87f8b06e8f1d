''' <summary>
''' Uses the same first twenty columns as the header row, with T0 in place of H0.
''' </summary>
Public Class ADAPFixedWidthFooterRow
    Inherits FixedWidthBilling.FixedWidthBilling.FixedWidthBillingRow

    Public Sub New(ByVal length As Integer)
        MyBase.New(length, " "c)
        initializeContent()
    End Sub
    Public Sub New(ByVal pContent As Char())
        ' As with the header, the row length follows the loaded line.
        MyBase.New(pContent.Length, " "c)
        mContent = pContent
    End Sub
    Public Sub initializeContent()
        Me.TrailerIndicator = "T0"
        Me.ContractorNumber = "S0000"
        Me.FileDate = Nothing
    End Sub

    Public Property TrailerIndicator() As String
        Get
            Return getText(0, 2)
        End Get
        Set(value As String)
            setText(value, 0, 2)
        End Set
    End Property
    Public Property ADAPID() As String
        Get
            Return getText(2, 5)
        End Get
        Set(value As String)
            setText(value, 2, 5)
        End Set
    End Property
    Public Property ContractorNumber() As String
        Get
            Return getText(7, 5)
        End Get
        Set(value As String)
            setText(value, 7, 5)
        End Set
    End Property

    ''' <summary>
    ''' The date starts at column 12 and the record count at 20, so the date has at most 8 columns.
    ''' </summary>
    Public Property FileDate() As Date
        Get
            Return getDate(12)
        End Get
        Set(value As Date)
            setDate(value, 12)
        End Set
    End Property
    'The record count of this file is calculated by adding the detail header record, detail record(s) 
    'and the record trailer record of all the detail record’s Program Number, Program Year, and 
    'Record Process, the total record count of the last detail record and add the total counts. 
    'There should be one “T0” record associated with the ADAP

    Public Property RecordCount() As Integer
        Get
            ' Nine columns at offset 20, so the largest count that fits is 999,999,999.
            Return CInt(getNumber(20, 9))
        End Get
        Set(value As Integer)
            setNumber(value, 20, 9)
        End Set
    End Property

End Class

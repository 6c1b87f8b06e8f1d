''' <summary>
''' Maps header-record fields onto fixed character positions of a FixedWidthBillingRow. The
''' indicator is two characters at 0, ADAPID is five at 2, ContractorNumber is five at 7, and
''' FileDate starts at 12. The length constructor fills the row with spaces and then sets "H0",
''' "S0000" and an empty date. The char-array constructor instead takes a line read from a file as
''' its content.
''' </summary>
Public Class ADAPFixedWidthHeaderRow
    Inherits FixedWidthBilling.FixedWidthBilling.FixedWidthBillingRow

    Public Sub New(ByVal length As Integer)
        MyBase.New(length, " "c)
        initializeContent()
    End Sub
    Public Sub New(ByVal pContent As Char())
        MyBase.New(pContent.Length, " "c)
        content = pContent
    End Sub
    Public Sub initializeContent()
        Me.HeaderIndicator = "H0"
        Me.ContractorNumber = "S0000"
        Me.FileDate = Nothing
    End Sub
    Public Property HeaderIndicator() As String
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

    Public Property FileDate() As Date
        Get
            Return getDate(12)
        End Get
        Set(value As Date)
            setDate(value, 12)
        End Set
    End Property

End Class

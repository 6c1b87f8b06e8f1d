''' <summary>
''' A subscriber record of the CMS input and response files. Each field has its own columns
''' (zero-based offset, width) within the first 164 of the row.
''' </summary>
Public Class ADAPFixedWidthDataRow
    Inherits FixedWidthBilling.FixedWidthBilling.FixedWidthBillingRow

    ''' <summary>
    ''' Makes a blank row of the given length, filled with spaces. The properties below reach up to
    ''' column 163, so with a length under 164 the later getters and setters throw when they copy
    ''' past the end.
    ''' </summary>
    Public Sub New(ByVal length As Integer)
        MyBase.New(length, " "c)
    End Sub
    Public Sub New(ByVal pContent As Char())
        ' The base builds a space-filled buffer of the same length, which sets the pad character.
        ' The next line replaces that buffer with the given array itself, not a copy, so setters
        ' write into the caller's array.
        MyBase.New(pContent.Length, " "c)
        mContent = pContent
    End Sub

    ''' <summary>
    ''' Columns 0 to 8. A longer value is cut to nine characters and a shorter one is padded with
    ''' spaces.
    ''' </summary>
    Public Property SSN() As String
        Get
            Return getText(0, 9)
        End Get
        Set(value As String)
            setText(value, 0, 9)
        End Set
    End Property

    Public Property Surname() As String
        Get
            ' Columns 9 to 14, so only six letters are kept: setting "Robertson" stores "Robert"
            ' and reads back as "Robert".
            Return getText(9, 6)
        End Get
        Set(value As String)
            setText(value, 9, 6)
        End Set
    End Property

    Public Property FirstInitial() As String
        Get
            Return getText(15, 1)
        End Get
        Set(value As String)
            setText(value, 15, 1)
        End Set
    End Property

    Public Property DOB() As Date
        Get
            ' Columns 16 to 23 as CCYYMMDD, so 5 March 1970 is "19700305". Blank or unreadable
            ' columns read as Date.MinValue, the default Date.
            Return getDate(16)
        End Get
        Set(value As Date)
            setDate(value, 16)
        End Set
    End Property

    Public Property SexCode() As String
        Get
            ' Column 24, between DOB ending at 23 and EffectiveDate starting at 25.
            Return getText(24, 1)
        End Get
        Set(value As String)
            setText(value, 24, 1)
        End Set
    End Property

    Public Property EffectiveDate() As Date
        Get
            Return getDate(25)
        End Get
        Set(value As Date)
            setDate(value, 25)
        End Set
    End Property

    Public Property TerminationDate() As Date
        Get
            Return getDate(33)
        End Get
        Set(value As Date)
            setDate(value, 33)
        End Set
    End Property

    Public Property RXID_Policy() As String
        Get
            ' Columns 41 to 60, the widest field of the row.
            Return getText(41, 20)
        End Get
        Set(value As String)
            setText(value, 41, 20)
        End Set
    End Property

    Public Property DocumentControlNumber() As String
        Get
            Return getText(61, 15)
        End Get
        Set(value As String)
            setText(value, 61, 15)
        End Set
    End Property

    Public Property RXGroup() As String
        Get
            Return getText(76, 15)
        End Get
        Set(value As String)
            setText(value, 76, 15)
        End Set
    End Property

    Public Property PartD_RxBIN() As String
        Get
            Return getText(91, 6)
        End Get
        Set(value As String)
            setText(value, 91, 6)
        End Set
    End Property

    Public Property PartD_RxPCN() As String
        Get
            Return getText(97, 10)
        End Get
        Set(value As String)
            setText(value, 97, 10)
        End Set
    End Property

    Public Property CoverageType() As String
        Get
            ' Column 107. With InsuranceType at 108, these are the two one-character fields
            ' between the Part D PCN and the disposition date.
            Return getText(107, 1)
        End Get
        Set(value As String)
            setText(value, 107, 1)
        End Set
    End Property

    Public Property InsuranceType() As String
        Get
            Return getText(108, 1)
        End Get
        Set(value As String)
            setText(value, 108, 1)
        End Set
    End Property

    Public Property CurrentDispositionDate() As Date
        Get
            ' Columns 109 to 116. Each date field takes eight columns, which is why the next field
            ' starts at 117.
            Return getDate(109)
        End Get
        Set(value As Date)
            setDate(value, 109)
        End Set
    End Property

    Public Property RxCurrentDispositionCode() As String
        Get
            Return getText(117, 2)
        End Get
        Set(value As String)
            setText(value, 117, 2)
        End Set
    End Property

    Public Property PartDEligibilityStartDate() As Date
        Get
            Return getDate(119)
        End Get
        Set(value As Date)
            setDate(value, 119)
        End Set
    End Property

    Public Property PartDEligibilityStopDate() As Date
        Get
            Return getDate(127)
        End Get
        Set(value As Date)
            setDate(value, 127)
        End Set
    End Property

    Public Property CurrentPartDEnrollmentDate() As Date
        Get
            Return getDate(135)
        End Get
        Set(value As Date)
            setDate(value, 135)
        End Set
    End Property

    Public Property CurrentPartDTerminationDate() As Date
        Get
            Return getDate(143)
        End Get
        Set(value As Date)
            setDate(value, 143)
        End Set
    End Property

    Public Property CurrentMedicarePartDContractorNumber() As String
        Get
            Return getText(151, 5)
        End Get
        Set(value As String)
            setText(value, 151, 5)
        End Set
    End Property

    Public Property MedicareBeneficiaryDateOfDeath() As Date
        Get
            ' Columns 156 to 163, the last field, which is why the row is 164 columns long.
            Return getDate(156)
        End Get
        Set(value As Date)
            setDate(value, 156)
        End Set
    End Property
End Class

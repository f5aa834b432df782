''' <summary>
''' Carries five string values as a plain property bag. Each property reads and writes its own
''' private backing field directly, with no validation, trimming or change notification, so whatever
''' is assigned, including Nothing or an empty string, is returned unchanged.
''' </summary>
Public Class BEUpdateWebsiteFields
    Public Property auth_key() As String
        Get
            Return _auth_key
        End Get
        Set(ByVal value As String)
            _auth_key = value
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing until the setter runs, because String fields default to Nothing in Visual
    ''' Basic; the same holds for each backing field below.
    ''' </summary>
    Private _auth_key As String
    Public Property WebUserID() As String
        Get
            Return _WebUserID
        End Get
        Set(ByVal value As String)
            _WebUserID = value
        End Set
    End Property
    Private _WebUserID As String
    Public Property WebPasswordID() As String
        Get
            Return _WebPasswordID
        End Get
        Set(ByVal value As String)
            _WebPasswordID = value
        End Set
    End Property
    Private _WebPasswordID As String
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property
    Private _Title As String
    Public Property URL() As String
        Get
            Return _URL
        End Get
        Set(ByVal value As String)
            _URL = value
        End Set
    End Property
    Private _URL As String
End Class

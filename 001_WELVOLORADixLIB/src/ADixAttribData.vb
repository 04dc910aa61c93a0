''' <summary>
''' Two independent records are kept here: one with a name, description, file name and a single
''' string of selected attributes, and one with an ID, two display names, a syntax string and six
''' Boolean flags. Each string property is backed by its own StringBuilder that the setter empties
''' and refills. Getters therefore always return a new String, and assigning Nothing reads back as
''' an empty string. ResetToDefault in each class returns every property to empty text or False.
''' Neither class shares state with the other or checks any relation between its fields.
''' </summary>
Public Class ADixAttribFile

    Private _Name As New System.Text.StringBuilder()
    Private _Description As New System.Text.StringBuilder()
    Private _FileName As New System.Text.StringBuilder()
    Private _selectedAttributes As New System.Text.StringBuilder()

    Public Property Name() As String
        Get
            Return _Name.ToString()
        End Get
        Set(ByVal value As String)
            ' The Remove is guarded by Length so an empty builder is left alone; after it, Append
            ' leaves exactly the new value, and appending Nothing adds nothing.
            If _Name.Length > 0 Then _Name.Remove(0, _Name.Length)
            _Name.Append(value)
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description.ToString()
        End Get
        Set(ByVal value As String)
            If _Description.Length > 0 Then _Description.Remove(0, _Description.Length)
            _Description.Append(value)
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _FileName.ToString()
        End Get
        Set(ByVal value As String)
            If _FileName.Length > 0 Then _FileName.Remove(0, _FileName.Length)
            _FileName.Append(value)
        End Set
    End Property

    ''' <summary>
    ''' All selections are kept as one string; this class neither splits nor validates its format.
    ''' </summary>
    Public Property selectedAttributes() As String
        Get
            Return _selectedAttributes.ToString()
        End Get
        Set(ByVal value As String)
            If _selectedAttributes.Length > 0 Then _selectedAttributes.Remove(0, _selectedAttributes.Length)
            _selectedAttributes.Append(value)
        End Set
    End Property

    Public Sub ResetToDefault()

        ' Assigning through the properties reuses the clear-and-append setters, so each builder
        ' keeps its instance.
        Name = ""
        Description = ""
        FileName = ""
        selectedAttributes = ""

    End Sub

End Class


Public Class ADixAttrib

    ''' <summary>
    ''' Only the four text members use the StringBuilder pattern; the six flags are plain Booleans
    ''' that start as False on construction.
    ''' </summary>
    Private _attributeID As New System.Text.StringBuilder()
    Private _lDAPDisplayName As New System.Text.StringBuilder()
    Private _attributeDisplayName As New System.Text.StringBuilder()
    Private _attributeSyntax As New System.Text.StringBuilder()
    ''' <summary>
    ''' Nothing in this class links these flags to each other or to the text fields; only their own
    ''' setters and ResetToDefault change them.
    ''' </summary>
    Private _GC As Boolean
    Private _MV As Boolean
    Private _SA As Boolean
    Private _RA As Boolean
    Private _CA As Boolean
    Private _PA As Boolean


    Public Property attributeID() As String
        Get
            Return _attributeID.ToString()
        End Get
        Set(ByVal value As String)
            If _attributeID.Length > 0 Then _attributeID.Remove(0, _attributeID.Length)
            _attributeID.Append(value)
        End Set
    End Property

    Public Property lDAPDisplayName() As String
        Get
            Return _lDAPDisplayName.ToString()
        End Get
        Set(ByVal value As String)
            If _lDAPDisplayName.Length > 0 Then _lDAPDisplayName.Remove(0, _lDAPDisplayName.Length)
            _lDAPDisplayName.Append(value)
        End Set
    End Property

    Public Property attributeDisplayName() As String
        Get
            Return _attributeDisplayName.ToString()
        End Get
        Set(ByVal value As String)
            If _attributeDisplayName.Length > 0 Then _attributeDisplayName.Remove(0, _attributeDisplayName.Length)
            _attributeDisplayName.Append(value)
        End Set
    End Property

    Public Property attributeSyntax() As String
        Get
            Return _attributeSyntax.ToString()
        End Get
        Set(ByVal value As String)
            If _attributeSyntax.Length > 0 Then _attributeSyntax.Remove(0, _attributeSyntax.Length)
            _attributeSyntax.Append(value)
        End Set
    End Property

    Public Property GC() As Boolean
        Get
            Return _GC
        End Get
        Set(ByVal value As Boolean)
            _GC = value
        End Set
    End Property

    Public Property MV() As Boolean
        Get
            Return _MV
        End Get
        Set(ByVal value As Boolean)
            _MV = value
        End Set
    End Property

    Public Property SA() As Boolean
        Get
            Return _SA
        End Get
        Set(ByVal value As Boolean)
            _SA = value
        End Set
    End Property

    Public Property RA() As Boolean
        Get
            Return _RA
        End Get
        Set(ByVal value As Boolean)
            _RA = value
        End Set
    End Property

    Public Property CA() As Boolean
        Get
            Return _CA
        End Get
        Set(ByVal value As Boolean)
            _CA = value
        End Set
    End Property

    Public Property PA() As Boolean
        Get
            Return _PA
        End Get
        Set(ByVal value As Boolean)
            _PA = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the same state as a newly constructed instance: four empty strings and all six flags
    ''' False.
    ''' </summary>
    Public Sub ResetToDefault()
        attributeID = ""
        lDAPDisplayName = ""
        attributeDisplayName = ""
        attributeSyntax = ""
        GC = False
        MV = False
        SA = False
        RA = False
        CA = False
        PA = False
    End Sub

End Class

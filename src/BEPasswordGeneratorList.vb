Imports Newtonsoft.Json

'Class created based on the result set returned from the administrative portal
Public Class BEPasswordGeneratorList

    Public Property PasswordGeneratorID() As String

    Public Property GeneratorName() As String

    Public Property GeneratorDescription() As String

    Public Property BEEnableIconOverlay() As String

    Public Property BEAutoFill() As String

    Public Property BEDefaultPasswordList() As String

    Public Property BEDefaultPasswordGenerator() As String

    ''' <summary>
    ''' The nested preferences repeat the flat BE settings above. The two copies are set
    ''' independently and are never kept in sync.
    ''' </summary>
    Public Property BEUpdatePreferences() As BEUpdatePreferences

End Class

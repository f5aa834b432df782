''' <summary>
''' Holds one password strength policy as settable properties with no logic, so nothing here checks
''' that the minimum counts fit within PreferredPasswordLength.
''' </summary>
Public Class PasswordStrengthPolicy
    Public Property PasswordStrengthPolicyID() As Integer
    Public Property PolicyName() As String
    Public Property PolicyDescription() As String
    Public Property MinimumLowerCaseCharacters() As Integer
    Public Property MinimumNumericCharacters() As Integer
    Public Property MinimumSymbolCharacters() As Integer
    Public Property MinimumUpperCaseCharacters() As Integer
    Public Property PreferredPasswordLength() As Integer
    Public Property RequiresUpperAndLowerCase() As Boolean
    ''' <summary>
    ''' CalculationWeightings is kept as a single unparsed string.
    ''' </summary>
    Public Property CalculationWeightings() As String
    Public Property PasswordStrengthCompliance() As Integer
    Public Property ComplianceMandatory() As Boolean
End Class

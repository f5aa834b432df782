''' <summary>
''' Holds one password strength policy: minimum character counts per character class, preferred
''' length, compliance level and flags, with weightings kept as raw text. Nothing is validated;
''' numbers default to 0, Booleans to False.
''' </summary>
Public Class PasswordStrengthPolicies

    Public Property PasswordStrengthPolicyID As Integer
    Public Property PolicyName As String
    Public Property PolicyDescription As String
    Public Property MinimumLowerCaseCharacters As Integer
    Public Property MinimumNumericCharacters As Integer
    Public Property MinimumSymbolCharacters As Integer
    Public Property MinimumUpperCaseCharacters As Integer
    Public Property PreferredPasswordLength As Integer
    Public Property RequiresUpperAndLowerCase As Boolean
    Public Property CalculationWeightings As String
    Public Property PasswordStrengthCompliance As Integer
    Public Property ComplianceMandatory As Boolean

End Class

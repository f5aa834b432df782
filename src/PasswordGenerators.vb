''' <summary>
''' Holds one generator's settings as plain values with no logic, so nothing here ties PG_MinLength
''' to PG_MaxLength or checks that the flags fit together. Whatever reads the object must apply
''' those rules. No property sets a default, so each Integer starts at 0 and each Boolean at False.
''' </summary>
Public Class PasswordGenerators
    Public Property PasswordGeneratorID As Integer
    Public Property GeneratorName As String
    Public Property GeneratorDescription As String
    Public Property PG_IncludeAlphaSpecial As Boolean
    Public Property PG_IncludeWordPhrases As Boolean
    Public Property PG_MinLength As Integer
    Public Property PG_MaxLength As Integer
    Public Property PG_LowerCaseChars As Boolean
    Public Property PG_UpperCaseChars As Boolean
    Public Property PG_NumericChars As Boolean
    Public Property PG_HigherAlphaRatio As Boolean
    Public Property PG_AmbiguousChars As Boolean
    Public Property PG_SpecialChars As Boolean
    Public Property PG_BracketChars As Boolean
    ''' <summary>
    ''' This free text is separate from the PG_SpecialChars flag; setting one does not change the
    ''' other.
    ''' </summary>
    Public Property PG_SpecialCharsText As String
    Public Property PG_BracketCharsText As String
    Public Property PG_NumberOfWords As Integer
    Public Property PG_MaximumWordLength As Integer
    Public Property PG_PrefixAppendWords As String
    Public Property PG_SeparateWordsWith As String
    Public Property PG_ExcludeChars As String
    Public Property PG_GeneratePattern As Boolean
    Public Property PG_Pattern As String
End Class

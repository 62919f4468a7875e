Imports System.Text.RegularExpressions

Namespace Utility
    Public Module StringEx

        ''' <summary>
        ''' String.Concat turns each part to text, with Nothing parts as empty: Combine("a",
        ''' Nothing, 3) gives "a3".
        ''' </summary>
        Public Function Combine(ByVal ParamArray Parts() As Object) As String
            Return String.Concat(Parts)
        End Function

        Public Function IsRegexMatch(ByVal Text As String, ByVal Pattern As String) As Boolean
            ' A Nothing Text gives False instead of the exception that Regex.IsMatch throws.
            Return Text IsNot Nothing AndAlso Regex.IsMatch(Text, Pattern)
        End Function

        Public Function IsNothingOrEmpty(ByVal Text As String) As Boolean
            Return String.IsNullOrEmpty(Text)
        End Function

        ''' <summary>
        ''' The error for a value that the named encoding scheme cannot take.
        ''' </summary>
        Public Function MakeArgumentException(ByVal Scheme As String, ByVal Value As Object) As ArgumentException
            Return New ArgumentException(String.Format("{0}: invalid value {1}", Scheme, Value))
        End Function

        ''' <summary>
        ''' Example: ("Scheme", "Len", 5, "too long") gives the message "Scheme: Len = 5: too long",
        ''' and Field also becomes the exception's parameter name.
        ''' </summary>
        Public Function MakeArgumentException(ByVal Scheme As String, ByVal Field As String, ByVal Value As Object, ByVal Message As String) As ArgumentException
            Return New ArgumentException(String.Format("{0}: {1} = {2}: {3}", Scheme, Field, Value, Message), Field)
        End Function

    End Module
End Namespace

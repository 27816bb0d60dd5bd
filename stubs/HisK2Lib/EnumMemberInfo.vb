' Stand-in for the maker's utility library HisK2Lib: only the members that src/ calls.
Namespace Info
    Public Class EnumMemberInfo
        ''' <summary>
        ''' The value of the member of enum T named pName; a name that T lacks raises an exception.
        ''' </summary>
        Function GetEnumValue(Of T)(pName As String) As Integer
            Return Convert.ToInt32([Enum].Parse(GetType(T), pName))
        End Function
    End Class
End Namespace

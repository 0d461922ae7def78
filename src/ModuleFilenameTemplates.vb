Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Module ModuleFilenameTemplates

    ''' <summary>
    ''' An empty result from GetCultures simply yields False.
    ''' </summary>
    Function IsCultureExists(name As String) As Boolean

        ' Get all available cultures 
        Dim cultures() As CultureInfo = CultureInfo.GetCultures(CultureTypes.AllCultures)

        ' Check whether any matches the name given 
        For Each culture As CultureInfo In cultures
            ' String.Equals is ordinal and case-sensitive, so "en-us" does not match "en-US". A
            ' Nothing name never matches.
            If culture.Name.Equals(name) Then Return True
        Next

        ' Return false as a default 
        Return False

    End Function

End Module

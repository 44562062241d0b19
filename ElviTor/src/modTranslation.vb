' Keeps one shared dictionary of Translation objects, keyed by string.
Imports System
Imports System.Collections.Generic

Module modTranslation
    ''' <summary>
    ''' Default comparer makes keys case-sensitive; adding a duplicate key throws.
    ''' </summary>
    Public trPool As New Dictionary(Of String, Translation)
End Module

' Declares a collection type that behaves exactly like a plain Hashtable, adding no members.
Imports System.Collections


#Region "CalendarNoteCollection"

''' <summary>
''' Keys and values stay untyped Object, so callers must cast what they read back.
''' </summary>
Public Class CalendarNoteCollection : Inherits Hashtable

End Class

#End Region

' Google contact and calendar event as Google.vb builds their request bodies.
Namespace GoogleResourceTypes
''' <summary>A contact; each section is any object whose JSON has the section's property names.</summary>
Public Class GoogleContact
    Public id, title, content As String
    Public name, email1, email2, extendedProperty, im, organization, phoneNumber1, phoneNumber2, structuredPostalAddress, where As Object
    Public category As GoogleCategory
End Class

Public Class GoogleCategory
    Public scheme, term As String
End Class

''' <summary>A calendar event; IdFlx is the portal's own id, left out of the JSON sent when Nothing.</summary>
Public Class GoogleEvent
    Public id As String
    Public start, [end] As GoogleEventTime
    Public IdFlx As Object

    Public Function Clone() As GoogleEvent
        Return DirectCast(MemberwiseClone(), GoogleEvent)
    End Function
End Class

Public Class GoogleEventTime
    Public dateTime As String
End Class
End Namespace

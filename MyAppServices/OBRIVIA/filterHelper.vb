Imports OBRIVIA.Globals
Imports OBRIVIA.Globals.Enums
Imports FLXUtilities
Imports flxEncoder
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA
''' <summary>
''' The Serializable attribute lets formatter-based serialization copy instances; the five private
''' fields below are the state that gets written, so renaming or adding a field changes the
''' serialized form.
''' </summary>
<Serializable()>
Public Class filterHelper
    Private _objectName As String
    Private _objectProperty As String
    Private _objectPath As String
    ''' <summary>
    ''' Held as Object with no conversion, so whatever the caller sets comes back with its type
    ''' unchanged; value types are stored boxed.
    ''' </summary>
    Private _value As Object
    Private _filterType As String

    Public Property ObjectName() As String
        '****************************************************************
        'Purpose: Sets or gets the objectName
        'Tables:  None
        '****************************************************************
        Get
            ' Assigning to the property name sets the getter's return value, a Visual Basic idiom
            ' equal to Return _objectName; the other getters work the same way.
            ObjectName = _objectName
        End Get
        Set(value As String)
            ' Setters store the value as given with no checks, so Nothing and empty strings are
            ' accepted and later returned as such.
            _objectName = value
        End Set
    End Property
    Public Property ObjectProperty() As String
        '****************************************************************
        'Purpose: Sets or gets the ObjectProperty
        'Tables:  None
        '****************************************************************
        Get
            ObjectProperty = _objectProperty
        End Get
        Set(value As String)
            _objectProperty = value
        End Set
    End Property

    Public Property ObjectPath() As String
        '****************************************************************
        'Purpose: Sets or gets the ObjectPath
        'Tables:  None
        '****************************************************************
        Get
            ObjectPath = _objectPath
        End Get
        Set(value As String)
            _objectPath = value
        End Set
    End Property

    Public Property Value() As Object
        '****************************************************************
        'Purpose: Sets or gets the Value
        'Tables:  None
        '****************************************************************
        Get
            Value = _value
        End Get
        Set(value As Object)
            _value = value
        End Set
    End Property

    ''' <summary>
    ''' FilterType is a plain string and nothing here limits it to a fixed set of values.
    ''' </summary>
    Public Property FilterType() As String
        '****************************************************************
        'Purpose: Sets or gets the FilterType
        'Tables:  None
        '****************************************************************
        Get
            FilterType = _filterType
        End Get
        Set(value As String)
            _filterType = value
        End Set
    End Property
End Class

End Namespace

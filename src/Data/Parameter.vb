Imports System.Data

Namespace Data
    ''' <summary>
    ''' Carries a parameter for ADataHelper. Only ParameterName and Value reach the SqlCommand, so
    ''' DbType and the other members have no effect on the query.
    ''' </summary>
    Public Class Parameter
        Implements System.Data.IDbDataParameter


        ''' <summary>
        ''' Several getters below treat these zero or empty starting values as unset and throw
        ''' NotImplementedException instead of returning them.
        ''' </summary>
        Private _name As String = String.Empty
        Private _value As Object = Nothing
        ''' <summary>
        ''' With no initializer, _type holds the DbType enum's zero member until a constructor that
        ''' takes a type assigns it.
        ''' </summary>
        Private _type As DbType
        Private _size As Integer = 0
        Private _scale As Byte = 0
        Private _precision As Byte = 0
        Private _sourceVersion As DataRowVersion = 0
        Private _sourceColumn As String = String.Empty
        Private _isNullable As Boolean = False
        ''' <summary>
        ''' This stays 0 until the Direction setter runs, and the getter throws while it is 0, so
        ''' Direction must be set before anything reads it.
        ''' </summary>
        Private _direction As System.Data.ParameterDirection = 0

        Public Property Value() As Object Implements System.Data.IDbDataParameter.Value
            Get
                Return _value
            End Get
            Set(value As Object)
                ' The value is stored as given, without conversion or any check against DbType, so
                ' changing DbType later leaves it untouched.
                _value = value
            End Set
        End Property

        Public Property DbType() As DbType Implements System.Data.IDbDataParameter.DbType
            Get
                Return _type
            End Get
            Set(value As DbType)
                _type = value
            End Set
        End Property

        Public Property ParameterName() As String Implements System.Data.IDataParameter.ParameterName
            Get
                Return _name
            End Get
            Set(value As String)
                ' The name is not checked, so an empty name or Nothing is accepted here.
                _name = value
            End Set
        End Property

        ''' <summary>
        ''' Value stays Nothing until set. A parameter sent with Nothing counts as not supplied, not
        ''' as SQL NULL.
        ''' </summary>
        Friend Sub New(name As String, type As DbType)
            _name = name
            _type = type
        End Sub

        ''' <summary>
        ''' Only the name and value reach the command, so this gives the same command parameter as
        ''' the name-and-value constructor called with the same two arguments.
        ''' </summary>
        Friend Sub New(name As String, type As DbType, value As Object)
            _name = name
            _type = type
            _value = value
        End Sub

        ''' <summary>
        ''' DbType stays at its enum default. That does not matter here, because the type is
        ''' inferred from the value.
        ''' </summary>
        Friend Sub New(name As String, value As Object)
            _name = name
            _value = value
        End Sub

        Public Property Direction() As System.Data.ParameterDirection Implements System.Data.IDataParameter.Direction
            Get
                ' 0 is not a ParameterDirection member (Input is 1), so it marks a direction that
                ' was never set.
                If _direction = 0 Then
                    Throw New NotImplementedException()
                End If
                Return _direction
            End Get
            Set(value As System.Data.ParameterDirection)
                _direction = value
            End Set
        End Property

        Public ReadOnly Property IsNullable() As Boolean Implements System.Data.IDataParameter.IsNullable
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Property SourceColumn() As String Implements System.Data.IDataParameter.SourceColumn
            Get
                ' Nothing and an empty string both count as unset, so setting SourceColumn to
                ' either one still makes this getter throw.
                If String.IsNullOrEmpty(_sourceColumn) Then
                    Throw New NotImplementedException()

                End If
                Return _sourceColumn
            End Get
            Set(value As String)
                _sourceColumn = value
            End Set
        End Property

        Public Property SourceVersion() As DataRowVersion Implements System.Data.IDataParameter.SourceVersion
            Get
                ' DataRowVersion members start at 256, so 0 means never set.
                If _sourceVersion = 0 Then
                    Throw New NotImplementedException()
                End If
                Return _sourceVersion
            End Get
            Set(value As DataRowVersion)
                _sourceVersion = value
            End Set
        End Property

        Public Property Precision() As Byte Implements System.Data.IDbDataParameter.Precision
            Get
                ' A precision that was never set, or was set to 0, cannot be read back, because
                ' reading it throws.
                If _precision = 0 Then
                    Throw New NotImplementedException()

                End If
                Return _precision
            End Get
            Set(value As Byte)
                _precision = value
            End Set
        End Property

        Public Property Scale() As Byte Implements System.Data.IDbDataParameter.Scale
            Get
                ' When _scale is 0, the getter falls through and returns the Byte default of 0, so
                ' an unset Scale reads as 0 without throwing, unlike Precision.
                If _scale = 0 Then


                Else
                    Return _scale
                End If
            End Get
            Set(value As Byte)
                _scale = value
            End Set
        End Property

        Public Property Size() As Integer Implements System.Data.IDbDataParameter.Size
            Get
                ' The setter always throws, so _size keeps its initial 0 and every read of Size
                ' returns 0.
                If _size < 0 Then
                    Throw New NotImplementedException()
                End If
                Return _size
            End Get
            Set(value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class
End Namespace

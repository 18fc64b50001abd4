''' <summary>
''' Datos para loguearse en el sitio
''' </summary>
''' <remarks></remarks>
Public Class ClassLogin

    ''' <summary>
    ''' Each Id property holds the element id of a field or button on the login page named by
    ''' NamePage.
    ''' </summary>
    Private _NamePage As String = String.Empty
    Private _IdUser As String = String.Empty
    Private _IdPass As String = String.Empty
    Private _IdButton As String = String.Empty

    ''' <summary>
    ''' Values are the text to enter into those fields. Every field starts as an empty string, and
    ''' the setters store values without checking them.
    ''' </summary>
    Private _ValueUser As String = String.Empty
    Private _ValuePass As String = String.Empty

    ''' <summary>
    ''' Nombre de la  Web
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property NamePage() As String
        Get
            Return _NamePage
        End Get
        Set(ByVal value As String)
            _NamePage = value
        End Set
    End Property

    ''' <summary>
    '''    Id del input que contiene el usuario
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property IdUser() As String
        Get
            Return _IdUser
        End Get
        Set(ByVal value As String)
            _IdUser = value
        End Set
    End Property

    ''' <summary>
    '''  Id del input que contiene el password
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property IdPass() As String
        Get
            Return _IdPass
        End Get
        Set(ByVal value As String)
            _IdPass = value
        End Set
    End Property
    ''' <summary>
    ''' Id del Botón que dispara el evento de aceptar el login
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IdButton() As String
        Get
            Return _IdButton
        End Get
        Set(ByVal value As String)
            _IdButton = value
        End Set
    End Property
    ''' <summary>
    '''  Valor Usuario
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property ValueUser() As String
        Get
            Return _ValueUser
        End Get
        Set(ByVal value As String)
            _ValueUser = value
        End Set
    End Property
    '''<summary>
    ''' Valor de la contraseña
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ValuePass() As String
        Get
            Return _ValuePass
        End Get
        Set(ByVal value As String)
            _ValuePass = value
        End Set
    End Property


End Class

' Holds the values of one bindable item: a name, type, ID, icon, password and PWEnabled flag. The
' setters only store their values. PropertyChanged is raised only when ChangeProperty is called
' with a property name, so bound targets refresh only on that call.
Imports System.ComponentModel
Imports System.Windows.Media.Imaging

Class lvBinding
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Backing fields for the properties below. Inside this class, each field is read and written
    ''' only through its matching property.
    ''' </summary>
    Private NameValue As String
    Private TypeValue As String
    Private PasswordValue As String
    Private IDValue As String
    Private PWEnabledValue As Boolean
    Private IconValue As BitmapImage

    Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with this instance as the sender. The name should match a property
    ''' such as "Password" so that targets bound to that property re-read it.
    ''' </summary>
    Sub ChangeProperty(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
    Property Name As String
        Get
            Return NameValue
        End Get
        Set(ByVal value As String)
            NameValue = value
        End Set
    End Property
    Property Type As String
        Get
            Return TypeValue
        End Get
        Set(ByVal value As String)
            TypeValue = value
        End Set
    End Property
    Property Password As String
        Get
            Return PasswordValue
        End Get
        Set(ByVal value As String)
            PasswordValue = value
        End Set
    End Property
    Property PWEnabled As Boolean
        Get
            Return PWEnabledValue
        End Get
        Set(ByVal value As Boolean)
            PWEnabledValue = value
        End Set
    End Property
    Property ID As String
        Get
            Return IDValue
        End Get
        Set(ByVal value As String)
            IDValue = value
        End Set
    End Property
    Property Icon As BitmapImage
        Get
            Return IconValue
        End Get
        Set(ByVal value As BitmapImage)
            IconValue = value
        End Set
    End Property
End Class

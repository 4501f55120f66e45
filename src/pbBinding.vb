' Lets a PasswordBox's Password take part in data binding through attached properties, because
' Password itself is not a dependency property. Setting BindPassword to True hooks
' PasswordChanged. After that, user edits are copied into BoundPassword, and any new BoundPassword
' value is pushed into the box. UpdatingPassword marks that a copy is in progress so the echo back
' into the box is skipped.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Threading

Class pbBinding
    Private Shared BoundPassword As DependencyProperty = DependencyProperty.RegisterAttached("BoundPassword", GetType(String), GetType(pbBinding), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnBoundPasswordChanged)))
    Private Shared BindPassword As DependencyProperty = DependencyProperty.RegisterAttached("BindPassword", GetType(Boolean), GetType(pbBinding), New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnBindPasswordChanged)))
    ''' <summary>
    ''' This flag is True only while HandlePasswordChanged is writing BoundPassword for that same
    ''' box.
    ''' </summary>
    Private Shared UpdatingPassword As DependencyProperty = DependencyProperty.RegisterAttached("UpdatingPassword", GetType(Boolean), GetType(pbBinding), New PropertyMetadata(False))

    Public Shared Sub OnBoundPasswordChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim pb As PasswordBox = TryCast(d, PasswordBox)
        ' Skips the write while HandlePasswordChanged is running, because otherwise the value
        ' would be fed back into the box that produced it.
        If Not GetUpdatingPassword(pb) Then
            pb.Password = DirectCast(e.NewValue, String)
        End If
    End Sub

    Public Shared Sub OnBindPasswordChanged(ByVal dp As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim pb As PasswordBox = TryCast(dp, PasswordBox)
        ' Detaching when the old value was True, before attaching when the new one is True, keeps
        ' at most one handler on each box as the flag toggles.
        If e.OldValue Then
            RemoveHandler pb.PasswordChanged, AddressOf HandlePasswordChanged
        End If
        If e.NewValue Then
            AddHandler pb.PasswordChanged, AddressOf HandlePasswordChanged
        End If
    End Sub

    Public Shared Sub HandlePasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim pb As PasswordBox = TryCast(sender, PasswordBox)
        ' The set, copy, clear order brackets the write so that OnBoundPasswordChanged sees the
        ' flag. For example, typing "a" stores "a" in BoundPassword without reassigning Password.
        SetUpdatingPassword(pb, True)
        SetBoundPassword(pb, pb.Password)
        SetUpdatingPassword(pb, False)
    End Sub

    Public Shared Sub SetBindPassword(ByVal dp As DependencyObject, ByVal value As Boolean)
        dp.SetValue(BindPassword, value)
    End Sub

    Public Shared Sub SetBoundPassword(ByVal dp As DependencyObject, ByVal value As String)
        dp.SetValue(BoundPassword, value)
    End Sub

    Public Shared Sub SetUpdatingPassword(ByVal dp As DependencyObject, ByVal value As Boolean)
        dp.SetValue(UpdatingPassword, value)
    End Sub

    Public Shared Function GetBindPassword(ByVal dp As DependencyObject) As Boolean
        Return dp.GetValue(BindPassword)
    End Function

    Public Shared Function GetBoundPassword(ByVal dp As DependencyObject) As String
        Return DirectCast(dp.GetValue(BoundPassword), String)
    End Function

    Public Shared Function GetUpdatingPassword(ByVal dp As DependencyObject) As Boolean
        Return dp.GetValue(UpdatingPassword)
    End Function


End Class

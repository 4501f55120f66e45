' Opens the developer or publisher web page through Process.Start when the matching About-window
' element is left-clicked.
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class About
   
    Public Sub lllDev_Clicked() Handles lllDev.MouseLeftButtonUp
        Process.Start("http://www.developer.example/")
    End Sub
    Public Sub Pub_Clicked() Handles pbPub.MouseLeftButtonUp, lllPub1.MouseLeftButtonUp, lllPub2.MouseLeftButtonUp
        Process.Start("http://www.publisher.example/")
    End Sub
End Class

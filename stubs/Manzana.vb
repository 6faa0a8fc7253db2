' Stand-in for Manzana, the library that reaches an iOS device over iTunes' USB service. No device
' can be had here: the phone is the folder that the environment variable IPHONE_ROOT names, its
' root standing for the device's "/". A connection is reported shortly after the phone is created
' when that folder exists, as a device notification would come.
Namespace Manzana
    Public Class ConnectEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub ConnectEventHandler(ByVal sender As Object, ByVal args As ConnectEventArgs)

    Public Class iPhone
        Private ReadOnly root As String = Environment.GetEnvironmentVariable("IPHONE_ROOT")

        Public Sub New(ByVal connected As ConnectEventHandler, ByVal disconnected As ConnectEventHandler)
            If root <> "" AndAlso Directory.Exists(root) Then
                Threading.ThreadPool.QueueUserWorkItem(Sub(state)
                                                           Threading.Thread.Sleep(500)
                                                           connected(Me, New ConnectEventArgs)
                                                       End Sub)
            End If
        End Sub

        ''' <summary>A device whose whole file system can be read, not only the media folder.</summary>
        Public ReadOnly Property IsJailbreak As Boolean
            Get
                Return Exists("/private/var/mobile/Applications")
            End Get
        End Property

        Friend Function LocalPath(ByVal phonePath As String) As String
            Return Path.Combine(root, phonePath.Replace("\", "/").TrimStart("/"c))
        End Function

        Public Function Exists(ByVal phonePath As String) As Boolean
            Return File.Exists(LocalPath(phonePath)) OrElse Directory.Exists(LocalPath(phonePath))
        End Function

        Public Function GetFiles(ByVal phonePath As String) As String()
            Return Array.ConvertAll(Directory.GetFiles(LocalPath(phonePath)), AddressOf Path.GetFileName)
        End Function

        Public Function GetDirectories(ByVal phonePath As String) As String()
            Return Array.ConvertAll(Directory.GetDirectories(LocalPath(phonePath)), AddressOf Path.GetFileName)
        End Function
    End Class

    Public Class iPhoneFile
        Inherits FileStream

        Private Sub New(ByVal localPath As String)
            MyBase.New(localPath, FileMode.Open, FileAccess.Read)
        End Sub

        Public Shared Function OpenRead(ByVal phone As iPhone, ByVal phonePath As String) As iPhoneFile
            Return New iPhoneFile(phone.LocalPath(phonePath))
        End Function
    End Class
End Namespace

Option Explicit On
Option Strict On

''' <summary>The machine code that a licence is bound to.</summary>
Public Class fingerprint
    ''' <summary>The MD5 hex of what identifies this machine: the same here each time, other elsewhere.</summary>
    Public Function Value() As String
        Return fileByteProcessor.GetMd5Hash(Environment.MachineName & "|" & Environment.OSVersion.VersionString & "|" & Environment.ProcessorCount).ToUpper()
    End Function
End Class

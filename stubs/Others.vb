' Stand-ins for the maker's small helpers: Ti.Utils.DESEncryptUtils (real DES, the stand-in's own key) and bo.str.
Imports System.Security.Cryptography
Imports System.Text

Namespace Ti.Utils

    Public Class DESEncryptUtils
        ''' <summary>The stand-in's own DES key, also used as the IV.</summary>
        Public Shared ReadOnly Key As Byte() = Encoding.ASCII.GetBytes("StandIn8")

        Public Shared Function Decrypt(lsText As String) As String
            Using loDes = DES.Create()
                loDes.Key = Key
                loDes.IV = Key
                Dim loData = Convert.FromBase64String(lsText)
                Return Encoding.UTF8.GetString(loDes.CreateDecryptor().TransformFinalBlock(loData, 0, loData.Length))
            End Using
        End Function
    End Class

End Namespace

Namespace bo

    Public Class str
        Public Shared Function StartsWith(lsText As String, lsPrefix As String) As Boolean
            Return lsText IsNot Nothing AndAlso lsText.StartsWith(lsPrefix)
        End Function
    End Class

End Namespace

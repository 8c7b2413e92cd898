' STAND-IN: the obfuscator's encrypted string table is not part of the source. This module only
' lets the code that reads it compile; it decodes nothing and throws for every id.
Namespace Global.StringProtection

    Public Module EncryptedStrings

        Public Function DecryptString(Id As Integer) As String
            Throw New NotSupportedException(String.Format("Encrypted string {0} is not available: the string table is not part of the source.", Id))
        End Function

    End Module

End Namespace

Namespace RFID.EPCglobal.TDS

    Partial Public Class EPCTag

        ''' <summary>
        ''' Segments are split at ":", while the four separators below all hold ".", so splitting
        ''' text on any one of them also breaks it at every other field, filter, scheme or identity
        ''' boundary.
        ''' </summary>
        Public Const UriSegDelimiter As String = ":"
        Public Const FilterSeparator As String = "."
        Public Const FieldSeparator As String = "."
        Public Const ENCODING_SCHEME_SEPARATOR As String = "."
        Public Const PURE_IDENTITY_URI_FIELD_SEPARATOR As String = "."

        ''' <summary>
        ''' Field labels used in the exceptions.
        ''' </summary>
        Friend NotInheritable Class FieldLabels
            Public Const FilterValue As String = "Filter Value"
            Public Const PartitionValue As String = "Partition Value"
            Public Const CompanyPrefix As String = "Company Prefix"
            Public Const LocationReference As String = "Location Reference"
            Public Const ExtensionComponent As String = "Extension Component"
            Public Const ItemReference As String = "Item Reference"
            Public Const SerialNumber As String = "Serial Number"
            ''' <summary>
            ''' This label differs from SerialNumber only by its "(encoded)" suffix.
            ''' </summary>
            Public Const SerialNumberEncoding As String = "Serial Number (encoded)"
        End Class

    End Class

    ''' <summary>
    ''' EPCEncodingSeparator holds the same "." as the EPCTag separators, so either constant splits
    ''' an encoding string at the same places.
    ''' </summary>
    Public NotInheritable Class EPCUtility
        ''' <summary>Separates the fields of an EPC's encoding string.</summary>
        Public Const EPCEncodingSeparator As String = "."
    End Class

End Namespace

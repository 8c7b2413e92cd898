Imports RenleTro.Utility

''' <summary>
''' A public class with settable properties, which XmlSerializer needs, used as the round-trip
''' subject.
''' </summary>
Public Class Sample
    Public Property Name As String
    Public Property Power As Double
End Class

Public Class UtilityTests

    <Fact>
    Public Sub XmlHelperRoundTripsAnObject()
        Dim Text As String = XmlHelper.XmlSerialize(New Sample With {.Name = "RG900", .Power = 21.5})
        Assert.Contains("<Name>RG900</Name>", Text)
        Dim Back As Sample = XmlHelper.XmlDeserialize(Of Sample)(Text)
        Assert.Equal("RG900", Back.Name)
        Assert.Equal(21.5, Back.Power)
    End Sub

    <Fact>
    Public Sub XmlHelperRejectsAnotherRootElement()
        ' The serializer expects a Sample root element, so any other root makes deserialization
        ' throw.
        Assert.Throws(Of InvalidOperationException)(Sub() XmlHelper.XmlDeserialize(Of Sample)("<Other/>"))
    End Sub

End Class

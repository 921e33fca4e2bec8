Imports System.Xml

''' <summary>
''' Reads a parameter file: &lt;sections&gt;&lt;section name="..."&gt;&lt;item key="..." value="..."/&gt;&lt;/section&gt;&lt;/sections&gt;
''' </summary>
Public Class XmlSettingsFileAccessor

    ''' <summary>
    ''' Holds Nothing until LoadSettings succeeds, and goes back to Nothing when a load fails.
    ''' GetSection reads it without a check, so SectionPresent and GetParam throw unless a load has
    ''' succeeded.
    ''' </summary>
    Private mXmlDoc As XmlDocument

    ''' <summary>
    ''' Returns False when the file can't be read as XML.
    ''' </summary>
    Public Function LoadSettings(ByVal strFilePath As String) As Boolean
        Try
            mXmlDoc = New XmlDocument
            mXmlDoc.Load(strFilePath)
            Return True
        Catch ex As Exception
            ' Clears the partly built document so that a failed load leaves no earlier settings
            ' readable.
            mXmlDoc = Nothing
            Return False
        End Try
    End Function

    Public Function SectionPresent(ByVal strSectionName As String) As Boolean
        Return Not GetSection(strSectionName) Is Nothing
    End Function

    Public Function GetParam(ByVal strSectionName As String, ByVal strKeyName As String, ByVal intValueIfMissing As Short) As Short
        Dim objSection As XmlElement = GetSection(strSectionName)

        If Not objSection Is Nothing Then
            For Each objItem As XmlElement In objSection.GetElementsByTagName("item")
                ' The first item with this key wins, and the key is compared case-sensitively.
                ' CShort throws when the value is not numeric or lies outside the Short range, for
                ' example "abc" or "40000".
                If objItem.GetAttribute("key") = strKeyName Then Return CShort(objItem.GetAttribute("value"))
            Next
        End If
        Return intValueIfMissing
    End Function

    Private Function GetSection(ByVal strSectionName As String) As XmlElement
        ' GetElementsByTagName searches every depth, not only children of the root, and the first
        ' section with a matching name is returned.
        For Each objSection As XmlElement In mXmlDoc.GetElementsByTagName("section")
            If objSection.GetAttribute("name") = strSectionName Then Return objSection
        Next
        Return Nothing
    End Function
End Class

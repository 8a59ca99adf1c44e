' Wraps an API error reporting that the requested version is unsupported, keeping the server's
' supported versions. The constructor reads each version element under supportedVersions, taking
' its number and optional prereleaseVersion attribute, then gives every entry the lowest number
' found as its minimum. SupportedVersions returns newly built entries rather than the stored list.
Imports System.Xml
'''<exclude/>
Public Class UnsupportedAPIVersionException
    Inherits APIException

    Private m_supportedVersions As New List(Of ServerAPIVersion)
    Public ReadOnly Property SupportedVersions() As List(Of ServerAPIVersion)
        Get
            ' Builds a new list of new entries on each call, so the stored list itself is never
            ' handed out.
            Dim results As New List(Of ServerAPIVersion)
            If Not m_supportedVersions Is Nothing Then
                For Each savi As ServerAPIVersion In m_supportedVersions
                    results.Add(New ServerAPIVersion(savi.MinSupportedVersion, savi.CurrentVersion, savi.PrereleaseVersion))
                Next
            End If
            Return results
        End Get
    End Property

    Friend Sub New(ByVal originalDocument_ As XmlDocument, ByVal message_ As String, ByVal errorElement_ As XmlElement)
        MyBase.New(originalDocument_, message_, APIException.APIErrorCodes_Enum.UnsupportedVersion)
        ' If any element fails, the exception is swallowed and SupportedVersions stays an empty
        ' list.
        Try
            Dim supportedVersions As New List(Of ServerAPIVersion)

            Dim minSupportedVersion As Integer? = Nothing

            For Each versionElement As XmlElement In errorElement_.SelectNodes("supportedVersions/version")
                Dim newversion As Integer = CType(versionElement.InnerText, Integer)
                ' Keeps the smallest number seen; for versions 5, 3, 7 the minimum ends as 3.
                If (Not minSupportedVersion.HasValue Or newversion < minSupportedVersion.GetValueOrDefault(0)) Then
                    minSupportedVersion = newversion
                End If
                ' The minimum is given as 0 here and set after the loop, once the lowest is known.
                supportedVersions.Add(New ServerAPIVersion(0, newversion, Connection.GetNullableIntFromAttribute(versionElement, "prereleaseVersion", False, Nothing)))
            Next

            For Each thisVersion As ServerAPIVersion In supportedVersions
                thisVersion.SetMinSupportedVersion(minSupportedVersion.GetValueOrDefault(0))
            Next

            m_supportedVersions = supportedVersions

        Catch ex As Exception

        End Try

    End Sub

End Class

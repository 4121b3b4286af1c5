' Stand-in for the Windows speech API's COM interop (namespace SpeechLib), which this machine lacks.
' It works through the registry as the speech API does: the voices are the subkeys of
' HKLM\SOFTWARE\Microsoft\Speech\Voices\Tokens, a token's attributes are the values of its Attributes
' subkey, and the default voice is DefaultTokenId under HKCU\SOFTWARE\Microsoft\Speech\Voices.
' Speak writes its text to standard output in place of sound.

Namespace SpeechLib

    Public Enum SpeechVoiceSpeakFlags
        ''' <summary>
        ''' Only the default flag is defined here, while the speech API's SpeechVoiceSpeakFlags also
        ''' has others, such as SVSFlagsAsync.
        ''' </summary>
        SVSFDefault = 0
    End Enum

    Public Interface ISpeechObjectToken
        ReadOnly Property Id As String
        ReadOnly Property Category As SpObjectTokenCategory
        Function GetAttribute(ByVal attributeName As String) As String
        Function MatchesAttributes(ByVal attributes As String) As Boolean
    End Interface

    Public Class SpObjectToken
        Implements ISpeechObjectToken

        Private ReadOnly tokenId As String
        Private ReadOnly attributeValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal tokenKey As RegistryKey)
            tokenId = tokenKey.Name
            Using attributesKey As RegistryKey = tokenKey.OpenSubKey("Attributes")
                If attributesKey IsNot Nothing Then
                    For Each attributeName As String In attributesKey.GetValueNames()
                        attributeValues(attributeName) = CStr(attributesKey.GetValue(attributeName))
                    Next
                End If
            End Using
        End Sub

        Public ReadOnly Property Id As String Implements ISpeechObjectToken.Id
            Get
                Return tokenId
            End Get
        End Property

        Public ReadOnly Property Category As SpObjectTokenCategory Implements ISpeechObjectToken.Category
            Get
                Return New SpObjectTokenCategory()
            End Get
        End Property

        ' Throws for an attribute the token lacks, as the speech API does.
        Public Function GetAttribute(ByVal attributeName As String) As String Implements ISpeechObjectToken.GetAttribute
            Return attributeValues(attributeName)
        End Function

        ' "Name=X;Language=409" matches when each named attribute holds its value; a bare name, when the attribute exists.
        Public Function MatchesAttributes(ByVal attributes As String) As Boolean Implements ISpeechObjectToken.MatchesAttributes
            For Each condition As String In attributes.Split(";"c)
                If condition.Trim().Length = 0 Then Continue For
                Dim nameAndValue() As String = condition.Split("="c)
                Dim value As String = Nothing
                If Not attributeValues.TryGetValue(nameAndValue(0).Trim(), value) Then Return False
                If nameAndValue.Length > 1 AndAlso Not String.Equals(value, nameAndValue(1).Trim(), StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            Return True
        End Function
    End Class

    Public Class SpObjectTokens
        Inherits List(Of ISpeechObjectToken)
    End Class

    Public Class SpObjectTokenCategory
        Private Const VoicesKey As String = "SOFTWARE\Microsoft\Speech\Voices"

        Public Property [Default] As String
            Get
                Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(VoicesKey)
                    If key Is Nothing Then Return ""
                    Return CStr(key.GetValue("DefaultTokenId", ""))
                End Using
            End Get
            Set(ByVal value As String)
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(VoicesKey)
                    key.SetValue("DefaultTokenId", value)
                End Using
            End Set
        End Property
    End Class

    Public Class SpVoice
        Private currentVoice As ISpeechObjectToken

        Public Property Voice As ISpeechObjectToken
            Get
                If currentVoice Is Nothing Then currentVoice = GetVoices("", "").Item(0)
                Return currentVoice
            End Get
            Set(ByVal value As ISpeechObjectToken)
                currentVoice = value
            End Set
        End Property

        ' The tokens that match the required attributes, the default voice first.
        Public Function GetVoices(ByVal requiredAttributes As String, ByVal optionalAttributes As String) As SpObjectTokens
            Dim tokens As New SpObjectTokens()
            Dim defaultId As String = New SpObjectTokenCategory().Default
            Using tokensKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Speech\Voices\Tokens")
                If tokensKey IsNot Nothing Then
                    For Each tokenName As String In tokensKey.GetSubKeyNames()
                        Using tokenKey As RegistryKey = tokensKey.OpenSubKey(tokenName)
                            Dim token As New SpObjectToken(tokenKey)
                            If Not token.MatchesAttributes(requiredAttributes) Then Continue For
                            If String.Equals(token.Id, defaultId, StringComparison.OrdinalIgnoreCase) Then
                                tokens.Insert(0, token)
                            Else
                                tokens.Add(token)
                            End If
                        End Using
                    Next
                End If
            End Using
            Return tokens
        End Function

        ''' <summary>
        ''' The flags are ignored, so nothing is ever spoken asynchronously, and nothing is
        ''' returned, while the speech API's Speak returns a stream number.
        ''' </summary>
        Public Sub Speak(ByVal text As String, ByVal flags As SpeechVoiceSpeakFlags)
            Console.WriteLine(text)
        End Sub
    End Class

End Namespace

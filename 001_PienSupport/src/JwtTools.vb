Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json

Public Class JwtTools
	Public Shared Function GetLicenseIdFromJwt(jwt As String) As String
		Dim root As JsonElement = DecodeJwtPayload(jwt)

		' TryGetProperty with a throwaway element only tests that the claim exists; GetProperty
		' then reads it, and GetString throws if the value is neither a string nor null.
		If root.TryGetProperty("sub", New JsonElement()) Then
			Return root.GetProperty("sub").GetString()
		End If

		Throw New Exception("Token bevat geen 'sub' veld (license ID).")
	End Function

	Public Shared Function GetURLFromJwt(jwt As String) As String
		Dim root As JsonElement = DecodeJwtPayload(jwt)

		If root.TryGetProperty("aud", New JsonElement()) Then
			Return root.GetProperty("aud").GetString()
		End If

		Throw New Exception("Token bevat geen 'aud' veld (URL).")
	End Function

	Public Shared Function DecodeJwtPayload(jwt As String) As JsonElement
		' Only the middle segment is decoded; the header and signature are split off but never
		' inspected.
		Dim parts = jwt.Split("."c)
		If parts.Length <> 3 Then Throw New Exception("Ongeldige token structuur")

		Dim payload = parts(1)

		' Fix base64url encoding
		payload = payload.Replace("-"c, "+"c).Replace("_"c, "/"c)

		' Padding is restored here: a 10-character segment has remainder 2 and gets "==" to reach
		' 12, while remainder 1 is left for FromBase64String to reject.
		Select Case payload.Length Mod 4
			Case 2
				payload &= "=="
			Case 3
				payload &= "="
		End Select

		Dim bytes = Convert.FromBase64String(payload)
		Dim doc = JsonDocument.Parse(bytes)

		Return doc.RootElement
	End Function
End Class

Imports AutoprovLibs.ServerLicense
Imports AutoprovLibs.v2.Enums
Imports HelpersObnorelPublic
Imports System.Web.HttpContext
Imports HelpersObnorelPublic.XML
Imports HelpersObnorelPublic.XML.XmlBuilder

Public Class global_quickvalidation
	''' <summary>
	''' Each of these fields is per thread, shared by all methods and by the nested QueryString
	''' constructor. ResponsePage must set all three before it constructs QueryString.
	''' </summary>
	<ThreadStatic> Shared pXlic As Lic
	<ThreadStatic> Shared resp As System.Web.HttpResponse
	<ThreadStatic> Shared requ As System.Web.HttpRequest

	''' <summary>
	''' Entry point that writes one XML reply. An empty query string, or any collected QueryString
	''' exception, produces the error document. Otherwise the decoded parameters are returned.
	''' </summary>
	Shared Sub ResponsePage()
		requ = Current.Request
		resp = Current.Response
		resp.Headers.Add("melvarex_provisioning", "valid")

		If String.IsNullOrEmpty(requ.Url.Query) Then
			Dim x As New List(Of QueryString.qsException)

			x.Add(New QueryString.qsException(QueryString.ExceptionCode.query_string_should_not_be_empty_dude))
			DoResponseError(x)
			Exit Sub
		End If

		' pXlic has to be loaded before New QueryString, because the constructor falls back to
		' pXlic.saltKey when no sessionid is given.
		With Current.Application
			pXlic = .Item("AppVarName_License")
		End With

		Dim qs As New QueryString
		If qs.Exceptions.Count > 0 Then
			DoResponseError(qs.Exceptions)
			Exit Sub
		End If

		DoResponseXML(qs)
	End Sub

	''' <summary>
	''' Each qsException becomes an Exception element with code and message attributes, appended
	''' under the document's child node at index 1, in list order.
	''' </summary>
	Private Shared Sub DoResponseError(exceptions As List(Of QueryString.qsException))
		Dim docXml As System.Xml.XmlDocument = XmlInitXmlDoc("Cloud_Provisioning")
		Dim xmlParamsNode As System.Xml.XmlNode = XmlAppendNode(docXml, docXml.ChildNodes(1), "Exceptions")

		For Each ex As QueryString.qsException In exceptions
			Dim att = New List(Of XmlNodeAttribute)
			att.Add(New XmlNodeAttribute("code", ex.exCode))
			att.Add(New XmlNodeAttribute("message", ex.exMessage))

			XmlAppendNode(docXml, xmlParamsNode, "Exception", att)
		Next
		XmlResponseToPage(docXml)
	End Sub
	''' <summary>
	''' Writes one name/value Param element per field, in fixed order. Integer and Boolean fields go
	''' through VB's implicit string conversion, so they appear as digits and as True or False.
	''' </summary>
	Private Shared Sub DoResponseXML(QS As QueryString)
		Dim docXml As System.Xml.XmlDocument = XmlInitXmlDoc("Cloud_Provisioning")
		Dim xmlParams As System.Xml.XmlNode = XmlAppendNode(docXml, docXml.ChildNodes(1), "Params")
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("SchemeGUID", QS.SchemeGUID))
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("Scheme.Description", QS.Profile.Scheme.Description))
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("LicenseKey", QS.LicenseKey))
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("CustomerNumber", QS.CustomerNumber))
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("LICID", QS.LICID))
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("PreviousLicID", QS.PreviousLicID))
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("BrandID", QS.BrandID))
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("BuildNumber", QS.BuildNumber))
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("IsDemo", QS.IsDemo))
		XmlAppendNode(docXml, xmlParams, "Param", GetParamsAttributes("SkipLicenseDateCheck", QS.SkipLicenseDateCheck))
		XmlResponseToPage(docXml)

	End Sub
	Private Shared Function GetParamsAttributes(paramName As String, paramValue As String) As List(Of XmlNodeAttribute)
		Dim x As New List(Of XmlNodeAttribute)

		x.Add(New XmlNodeAttribute("name", paramName))
		x.Add(New XmlNodeAttribute("value", paramValue))

		Return x
	End Function

	Private Class QueryString
		''' <summary>
		''' exCode is the numeric enum value, and exMessage is the enum name with underscores turned
		''' into spaces. For example, empty_scheme_guid gives code 2013 and the message "empty
		''' scheme guid".
		''' </summary>
		Public Class qsException
			Property ex As ExceptionCode
			Property exCode As Integer
			Property exMessage As String
			Sub New(code As ExceptionCode)
				ex = code
				exCode = code
				exMessage = Replace([Enum].GetName(GetType(ExceptionCode), code), "_", " ")
			End Sub
		End Class
		Public SaltKey As String
		Public SetSaltKeyInResponse As Boolean
		Public CouldNotDecryptSTR As Boolean
		Public SkipLicenseDateCheck As Boolean
		Friend TryCatchEx As Exception
		Friend Profile As AutoprovLibs.v2.Structures.AutoprovProfile
		Public Exceptions As New List(Of qsException)
		Public SchemeGUID As String
		Public LicenseKey As String
		Public LICID As String
		Public PreviousLicID As String
		Public CustomerNumber As String
		Public BrandID As Integer
		Public BuildNumber As Integer
		Public IsDemo As Boolean

		Public Enum ExceptionCode
			query_string_should_not_be_empty_dude = 1001
			db_is_not_accessible = 1081
			profile_not_found_or_no_active_profile_found = 1091
			param_salt_not_defined = 1095
			empty_scheme_guid = 2013
			profile_not_found = 2021
			profile_has_no_brand_id_defined = 2211
			profile_defined_brand_id_is_0 = 2213
			profile_has_no_param_salt_defined = 2231
			scheme_guid_not_defined_in_query_string = 3463
			scheme_guid_not_defined_in_encrypted_data = 3465
			scheme_guid_and_tagstr_do_not_match = 3467
			brand_id_not_defined_in_encrypted_data = 3471
			license_key_not_defined_in_encrypted_data = 3481
			phone_id_not_defined_in_encrypted_data = 3483
			scheme_guid_in_qs_does_not_match_with_encrypted_data = 3581
			brand_id_in_qs_does_not_match_with_encrypted_data = 3583
		End Enum

		''' <summary>
		''' Decodes and validates the request into the public fields. Each failure adds one
		''' qsException and leaves the constructor immediately, so at most one is recorded per
		''' request.
		''' </summary>
		Sub New()
			Dim AES As Crypt.AES

			Dim DecryptStr As String
			Dim SaltKey_HashLength16 As String
			Dim FinalMd5Hash As String
			Dim SaltParam As HelpersAutoprov.PhoneParams.AprParam
			Dim decStr As String
			Dim qsParams As qsParamsStr
			Try
				Dim foundProfile As Boolean
				' Form decoding turns '+' into a space, so spaces are turned back into '+' before
				' the Base64 cipher text is decrypted.
				Dim encStr As String = Replace(requ.Params("str"), " ", "+")
				Dim SchemeGUID As String = requ.Params("sch")
				Dim sessionID As String = requ.Params("sessionid")


				' A sessionid overrides the license salt and sets SetSaltKeyInResponse.
				If Not String.IsNullOrEmpty(sessionID) Then
					SetSaltKeyInResponse = True
					SaltKey = sessionID
				Else
					SaltKey = pXlic.saltKey
				End If

				Dim ReqQSEmpty As Boolean = String.IsNullOrEmpty(requ.Url.Query)

				If String.IsNullOrEmpty(SchemeGUID) Then
					Exceptions.Add(New qsException(ExceptionCode.scheme_guid_not_defined_in_query_string))
					Exit Sub
				End If

				Dim isreload As Boolean = False

				' Tries GetProfile at most twice. A profile counts only if its scheme GUID is
				' non-empty, it is active, and its validUntil is either in year 1899 or later than
				' yesterday. Between the two tries, the database must be reachable and the
				' AppVarName_Profiles application variable is set to True. isreload stops a third
				' pass.
				Do
					Profile = HelpersAutoprov.Profiles.GetProfile(SchemeGUID)
					foundProfile = False
					If Not Profile Is Nothing Then
						If Not String.IsNullOrEmpty(Profile.Scheme.GUID) And Profile.Scheme.active And (Profile.Scheme.validUntil.Year = 1899 Or Profile.Scheme.validUntil > Today.AddDays(-1)) Then foundProfile = True
					End If
					If Not foundProfile And Not isreload Then
						If Not SQL2.DbIsAccessible Then
							Exceptions.Add(New qsException(ExceptionCode.db_is_not_accessible))
							Exit Sub
						End If
						HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_Profiles", True)
						isreload = True
						Continue Do
					End If
					Exit Do
				Loop

				If Not foundProfile Then
					Exceptions.Add(New qsException(ExceptionCode.profile_not_found_or_no_active_profile_found))
					Exit Sub
				End If

				' The profile must define a non-empty \WebApp\ParamSalt value. That value goes
				' into the AES key, so decryption cannot proceed without it.
				SaltParam = Profile.AprParams.Find(Function(prms) prms.Name = "\WebApp\ParamSalt")

				If SaltParam Is Nothing OrElse String.IsNullOrEmpty(SaltParam.Value) Then
					Exceptions.Add(New qsException(ExceptionCode.param_salt_not_defined))
					Exit Sub
				End If

				' The first 16 characters of the MD5 hash of SaltKey are used as the IV. The same
				' 16 characters, followed by the salt value, are hashed again to make the key, and
				' both are passed as ASCII.
				SaltKey_HashLength16 = Crypt.MD5.MD5Hash(SaltKey, Crypt.MD5.MD5Format.NoSeparators).Substring(0, 16)
				FinalMd5Hash = Crypt.MD5.MD5Hash(SaltKey_HashLength16 & SaltParam.Value, Crypt.MD5.MD5Format.NoSeparators)

				AES = New Crypt.AES(FinalMd5Hash, SaltKey_HashLength16, HelpersObnorelPublic.Crypt.AES.AESKeySize.k256, Security.Cryptography.CipherMode.CBC, Text.Encoding.ASCII)

				DecryptStr = AES.DecryptData(encStr)

				' The plaintext is read as ';'-separated name=value pairs. If no licid comes out,
				' the plaintext is Base64-decoded as UTF-7 and parsed a second time. If licid is
				' still missing and the query is not empty, CouldNotDecryptSTR is set.
				qsParams = Data.QueryStringToObject(Of qsParamsStr)(DecryptStr, ";")
				If String.IsNullOrEmpty(qsParams.licid) Then
					decStr = Common.Base64Decode(DecryptStr, Common.Base64Coding.Utf7)
					qsParams = Data.QueryStringToObject(Of qsParamsStr)(decStr, ";")

					If Not ReqQSEmpty And String.IsNullOrEmpty(qsParams.licid) Then
						CouldNotDecryptSTR = True
					End If
				End If

				Me.SchemeGUID = qsParams.tagstr
				LicenseKey = qsParams.aid
				LICID = qsParams.licid
				PreviousLicID = qsParams.prevlicid
				CustomerNumber = qsParams.customernumber
				' A brandid or buildnumber that is not a number leaves the field at 0 instead of
				' failing.
				Integer.TryParse(qsParams.brandid, BrandID)
				Integer.TryParse(qsParams.buildnumber, BuildNumber)
				' isdemo counts as true when it matches True or "1".
				IsDemo = Common.StringsEqual(qsParams.isdemo, True) Or Common.StringsEqual(qsParams.isdemo, "1")

				' The decrypted tagstr must equal the sch query parameter exactly, and the
				' comparison is case-sensitive.
				If Not String.Equals(Me.SchemeGUID, SchemeGUID) Then
					Exceptions.Add(New qsException(ExceptionCode.scheme_guid_in_qs_does_not_match_with_encrypted_data))
					Exit Sub
				End If
				If String.IsNullOrEmpty(LicenseKey) Then
					Exceptions.Add(New qsException(ExceptionCode.phone_id_not_defined_in_encrypted_data))
					Exit Sub
				End If
				If String.IsNullOrEmpty(LICID) Then
					Exceptions.Add(New qsException(ExceptionCode.license_key_not_defined_in_encrypted_data))
					Exit Sub
				End If
			Catch ex As Exception
				CouldNotDecryptSTR = True
				TryCatchEx = ex
				HelpersObnorelPublic.HTTP.ResponseString(ex.Message)
			End Try
		End Sub

		''' <summary>
		''' The property names match the keys in the decrypted name=value text that
		''' QueryStringToObject fills. Every value stays a string until the constructor converts it.
		''' </summary>
		Friend Class qsParamsStr
			Property aid As String
			Property licid As String
			Property prevlicid As String
			Property customernumber As String
			Property tagstr As String
			Property brandid As String
			Property buildnumber As String
			Property isdemo As String

		End Class
	End Class

End Class

Imports System.Web

''' <summary>
''' Class that builds the license key table as ASP.NET HTML controls. The caller supplies the
''' display text through c_labels and passes in the wrapper control that receives the table.
''' </summary>
Public Class RenderPotentialActivationKeys

	''' <summary>
	''' Display texts for the header, column headings and buttons. Nothing is rendered without them,
	''' so the constructor must receive a filled instance.
	''' </summary>
	Private Labels As c_labels
	Public Class c_labels
		Friend pt_availLicense_header As String
		Friend pt_availLicense_cunr As String
		Friend pt_availLicense_key As String
		Friend pt_availLicense_validUntil As String
		Friend pt_availLicense_btn_activate As String
		Friend pt_availLicense_btn_expired As String
		Friend pt_availLicense_btn_addNew As String
		Sub New(inHeader As String, inCuNr As String, inKey As String, inValidUntil As String, inBtnActivate As String, inBtnExpired As String, inBtnAddNew As String)
			pt_availLicense_header = inHeader
			pt_availLicense_cunr = inCuNr
			pt_availLicense_key = inKey
			pt_availLicense_validUntil = inValidUntil
			pt_availLicense_btn_activate = inBtnActivate
			pt_availLicense_btn_expired = inBtnExpired
			pt_availLicense_btn_addNew = inBtnAddNew
		End Sub
	End Class

	Sub New(inLabels As c_labels)
		Labels = inLabels
	End Sub
	''' <summary>
	''' Creates a div with the shared row classes plus the extra class, attaches it to the wrapper
	''' at once and returns it so the caller can fill it. Rows therefore appear in the order this
	''' function is called.
	''' </summary>
	Private Function AppendRow(wrapperControl As System.Web.UI.HtmlControls.HtmlGenericControl, cssClass As String) As System.Web.UI.HtmlControls.HtmlGenericControl
		Dim newRow = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
		newRow.Attributes.Add("class", "row my-2 align-items-center " & cssClass)
		wrapperControl.Controls.Add(newRow)
		Return newRow
	End Function
	''' <summary>
	''' Unlike AppendRow, this returns the div without attaching it anywhere. innerHTML is assigned
	''' as raw markup, not as encoded text.
	''' </summary>
	Private Function AppendCol(innerHTML As String, cssClass As String) As System.Web.UI.HtmlControls.HtmlGenericControl
		Dim newCol = New System.Web.UI.HtmlControls.HtmlGenericControl("div") With {
			.InnerHtml = innerHTML
		}
		With newCol
			.Attributes.Add("class", cssClass)
		End With
		Return newCol
	End Function

	''' <summary>
	''' Builds one row's button. When disabled is true, the expired label replaces the activate
	''' label, and the button gets both the Disabled property and the "disabled" CSS class. The data
	''' attributes are added only for non-empty values, so anything that reads them must allow for
	''' their absence.
	''' </summary>
	Private Function AppendActivateButton(licenseKeyGUID As String, customerNumber As String, disabled As Boolean) As System.Web.UI.HtmlControls.HtmlButton
		Dim btnActivate = New System.Web.UI.HtmlControls.HtmlButton() With {
			.InnerHtml = IIf(disabled, Labels.pt_availLicense_btn_expired, Labels.pt_availLicense_btn_activate),
			.Disabled = disabled
		}
		With btnActivate
			.Attributes.Add("class", "btn btn-primary btn_activateLicense " & IIf(disabled, "disabled", ""))
			If (Not String.IsNullOrEmpty(customerNumber)) Then
				.Attributes.Add("data-customer-number", customerNumber)
			End If
			If (Not String.IsNullOrEmpty(licenseKeyGUID)) Then
				.Attributes.Add("data-license-key-guid", licenseKeyGUID)
			End If
		End With
		Return btnActivate
	End Function

	''' <summary>
	''' The footer button is a styled div, not a button element. It shows the add-new label and
	''' carries the btn_deactivateLicense class.
	''' </summary>
	Private Function AppendCloseButton() As System.Web.UI.HtmlControls.HtmlGenericControl
		Dim btnClose = New System.Web.UI.HtmlControls.HtmlGenericControl("div") With {
			.InnerHtml = Labels.pt_availLicense_btn_addNew
		}
		With btnClose
			.Attributes.Add("class", "col-xs-12 btn btn-sm btn-secondary w-100 btn_deactivateLicense")
			.Attributes.Add("data-dismis", "modal")
		End With
		Return btnClose
	End Function

	''' <summary>
	''' Only keys that are not deleted and are active are considered. If none remain, the method
	''' returns before clearing, so the wrapper keeps its previous content. Otherwise the wrapper is
	''' emptied and rebuilt as three rows in order: header text, key table, footer button.
	''' </summary>
	Sub DrawPotentialActivationKey(licid As String, ByVal wrapperControl As System.Web.UI.HtmlControls.HtmlGenericControl, potentialActivationKeys As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey))
		Dim activePotentialActivationKeys As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey) = potentialActivationKeys.FindAll(Function(x) Not x.Deleted And x.IsActive)

		If activePotentialActivationKeys.Count = 0 Then Exit Sub

		wrapperControl.Controls.Clear()

		Dim pKeyRow = AppendRow(wrapperControl, "hint")
		pKeyRow.Controls.Add(New System.Web.UI.HtmlControls.HtmlGenericControl("div") With {.InnerHtml = Labels.pt_availLicense_header})

		pKeyRow = AppendRow(wrapperControl, "div_table_fixed")
		' DrawTable filters again by licid. The table can therefore hold only its heading row even
		' though active keys exist.
		pKeyRow.Controls.Add(DrawTable(licid, activePotentialActivationKeys))

		Dim footerRow = AppendRow(wrapperControl, "footer")
		footerRow.Controls.Add(AppendCloseButton())
	End Sub
	''' <summary>
	''' The four heading cells line up with the four cells of each data row. The third heading is
	''' empty because the activate button sits in that column.
	''' </summary>
	Private Function DrawTable(licid As String, activePotentialActivationKeys As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey)) As System.Web.UI.WebControls.Table
		Dim pKeyTable As New System.Web.UI.WebControls.Table
		Dim headerRow = New System.Web.UI.WebControls.TableHeaderRow
		pKeyTable.Controls.Add(headerRow)
		With headerRow
			.Cells.Add(New System.Web.UI.WebControls.TableHeaderCell With {.Text = Labels.pt_availLicense_cunr})
			.Cells.Add(New System.Web.UI.WebControls.TableHeaderCell With {.Text = Labels.pt_availLicense_key})
			.Cells.Add(New System.Web.UI.WebControls.TableHeaderCell)
			.Cells.Add(New System.Web.UI.WebControls.TableHeaderCell With {.Text = Labels.pt_availLicense_validUntil})
		End With
		For Each apotentialActivationKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey In activePotentialActivationKeys
			' A key is listed only if one of its PhoneIDs equals licid exactly. All other keys are
			' skipped silently.
			If (Not apotentialActivationKey.PhoneIDs.Find(Function(phoneID) phoneID.PhoneId = licid) Is Nothing) Then
				' Test keys show the full formatted code and their ValidUntil as yyyy-MM-dd HH:mm.
				' All other keys get the hidden formatting and the &infin; entity. TableCell.Text
				' is written without HTML encoding, so the entity renders as ∞.
				Dim formattedKey As String = IIf(apotentialActivationKey.IsTestKey, HelpersLicenseForm.Formatting.FormatCode(apotentialActivationKey.LicenseKey), HelpersLicenseForm.Formatting.FormatCodeHidden(apotentialActivationKey.LicenseKey))
				Dim formattedValidUntil As String = IIf(apotentialActivationKey.IsTestKey, Format(apotentialActivationKey.ValidUntil, "yyyy-MM-dd HH:mm"), "&infin;")
				' Only a test key can be disabled. For example, a test key whose ValidUntil was
				' two hours ago gets the expired button label and a red date cell, while a
				' non-test key with the same date stays enabled.
				Dim disabled As Boolean = apotentialActivationKey.IsTestKey And apotentialActivationKey.ValidUntil < Now
				Dim tableRow = New System.Web.UI.WebControls.TableRow
				pKeyTable.Rows.Add(tableRow)
				tableRow.Cells.Add(New System.Web.UI.WebControls.TableCell With {.Text = apotentialActivationKey.CustomerNumber})
				tableRow.Cells.Add(New System.Web.UI.WebControls.TableCell With {.Text = formattedKey})
				Dim cell As New System.Web.UI.WebControls.TableCell
				cell.Controls.Add(AppendActivateButton(apotentialActivationKey.GUID, apotentialActivationKey.CustomerNumber, disabled))
				tableRow.Cells.Add(cell)
				tableRow.Cells.Add(New System.Web.UI.WebControls.TableCell With {.Text = formattedValidUntil, .CssClass = IIf(disabled, " red", "")})
			End If
		Next
		Return pKeyTable
	End Function
End Class

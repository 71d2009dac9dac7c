' Builds the form's layout at run time from definition rows fetched through objCoreBO. It sizes
' the form to the primary screen, then reads group rows and creates one tab page per group, each
' with its sub-buttons, a panel and an optional read-only grid, and records each group in
' mv_arrObjGroups. Next it shows or hides the fixed form buttons from the object's button flags
' and ExeFlag, reads field rows into mv_arrObjFields with their default values resolved, and loads
' validation rules. Only after all of this, and only for ExeFlag 0, 2 or 9, does GetMasterData
' load data; any failure is logged and reported in a message box.
Imports System.Xml
Imports CommonLibrary
Imports System.Data.SqlClient
Imports System.EventArgs
Imports System.Object
Imports System.Drawing
Imports Xceed.Grid
Imports Xceed.Editors
Imports Xceed.SmartUI.Controls
Imports System.ComponentModel
Imports System.Data
Imports AppCore.CommonLogic
Imports AppCore.NewDataAccess
Imports System.Collections.Generic


Partial Public Class frmMaster

	'Variables Area
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' The row values below are never cleared between rows, so a column missing from one row keeps
	''' the value read for the previous row.
	''' </summary>
	Private Sub LoadScreen()
		Const c_ProcName As String = "LoadScreen"
		Dim lErr As Long
		' Used only to label the error log entry written in the Catch block.
		Dim strProcName As String = "AppCore.frmMaster" & "." & Me.ObjectName & "." & c_ProcName
		Dim sSQL As String
		Dim strTmp As String
		Dim objCoreBO As New BDSDeliveryManagement
		Dim xmlObjDefDoc As New XmlDocument
		Dim i, J, K As Integer
		Dim iWidth, iHeight As Integer
		Dim objScreen As Screen
		Dim iScreenHeight, iScreenWidth As Integer


		Dim blnEnabled As Boolean
		Dim blnMandatory As Boolean
		Dim blnVisible As Boolean
		Dim blnRiskField As Boolean
		Dim iODRNUM As Integer
		Dim iGridIDx As Integer
		Dim xmlMasterNode As XmlNodeList
		Dim xmlDefNodes As XmlNodeList
		Dim strXSQL As String
		Dim strX As String
		Dim strAMTEXP As String
		Dim strAutoIDChk As String
		Dim strCareByChk As String
		Dim strObjCareByChk As String
		Dim strFLDNAME As String
		Dim strDATATYPE As String
		Dim strDEFNAME As String
		Dim strDEFDESC As String
		Dim strDEFPARAM As String
		Dim strDEFVAL As String
		Dim strCTLTYPE As String
		Dim strOBJNAME As String
		Dim strFLDTYPE As String
		Dim strFLDMASK As String
		Dim strFLDFORMAT As String
		Dim strLLIST As String
		Dim strLOOKUP As String
		Dim strLOOKUPNAME As String
		Dim strSEARCHCODE As String
		Dim strSRMODCODE As String
		Dim strLCHK As String
		Dim strCapt As String
		Dim strEN_CAPT As String
		Dim iFLDLEN As Integer
		Dim strGRNAME As String
		Dim strFLDGRNAME As String
		Dim strSAMODNAME As String
		Dim strGRBUTTONS As String
		Dim iBTNTop As Integer
		Dim strButtonFlag As String
		Dim strGRTYPE As String
		Dim strGRCAPTION As String
		Dim strEN_GRCAPTION As String
		Dim strObjCaption As String
		Dim strEN_OBJTITLE As String
		Dim strOBJBUTTONS As String
		Dim strGRSEARCHCODE As String
		Dim strTAGFIELD As String
		Dim strINVNAME As String
		Dim strINVFORMAT As String
		Dim strTAGVALUE As String
		Dim strTAGLIST As String
		Dim strTAGUPDATE As String
		Dim strSUBFIELD As String
		Dim strPDEFNAME As String
		Dim strPDEFVAL As String
		Dim strVALIDTAG As String
		Dim strFromCriteria As String


		Dim tabMasterPage As System.Windows.Forms.TabPage
		Dim pnMasterPanel As System.Windows.Forms.Panel
		Dim iPNIdx As Integer
		Dim btnTabButton As System.Windows.Forms.Button
		Dim iBTNPOS As Integer
		Dim grdGroup As GridEx
		Dim objGroup As CGrpMaster
		Dim objFieldMaster As CFieldMaster
		Dim columnManagerRow As Xceed.Grid.ColumnManagerRow

		Try

			objScreen = Screen.PrimaryScreen

			iScreenHeight = objScreen.Bounds.Height
			iScreenWidth = objScreen.Bounds.Width

			' Scales the 800x600 design to the screen, with the horizontal factor capped at 1.5; a
			' 1920x1080 screen gives X = 2.4, capped to 1.5, so the tab control is 616 * 1.5 = 924
			' wide.
			mv_dblWindowSizeRatio_X = (iScreenWidth / 800)
			mv_dblWindowSizeRatio_X = IIf(mv_dblWindowSizeRatio_X <= 1.5, mv_dblWindowSizeRatio_X, 1.5)
			' The vertical factor has no cap, so the same 1080-high screen gives Y = 1.8 and a tab
			' height of 360 * 1.8 = 648.
			mv_dblWindowSizeRatio_Y = (iScreenHeight / 600)

			tabMaster.Width = 616 * mv_dblWindowSizeRatio_X
			tabMaster.Height = 360 * mv_dblWindowSizeRatio_Y
			
			' Form height stacks the caption label, the tab control's top offset and height, and
			' one row of bottom buttons, plus 25 pixels of margin.
			Me.Height = lblCaption.Height + tabMaster.Top + tabMaster.Height + btnOK.Height + 20 + 5

			' Keeps the same margin on both sides of the tab control, so a 924-wide tab at Left 8
			' gives a 940-wide form.
			Me.Width = tabMaster.Width + 2 * tabMaster.Left

			iWidth = Me.Width
			iHeight = Me.Height

			' Centres the form, at the size just set, on the primary screen. The "/" result is a
			' Double and is rounded when stored, so a 1024-wide screen and a 640-wide form give
			' Left = 192.
			Me.Left = (iScreenWidth - iWidth) / 2
			Me.Top = (iScreenHeight - iHeight) / 2

			' Pages are cleared first, so running this method again rebuilds the tabs instead of
			' adding to them.
			tabMaster.TabPages.Clear()

			' Group rows are joined to their object row and ordered by ODRNUM, which sets the tab
			' order. Single quotes in the form's properties are doubled to keep them inside the
			' literals. The left side is upper-cased but the property values are not, so they
			' match only when they are already upper case.
			sSQL = "SELECT GR.ODRNUM, GR.GRNAME, GR.OBJNAME, GR.GRTYPE, GR.GRCAPTION, GR.EN_GRCAPTION, GR.SEARCHCODE, GR.CAREBYCHK, " & vbNewLine & _
				"GR.GRBUTTONS, OBJ.OBJTITLE, OBJ.EN_OBJTITLE, OBJ.OBJBUTTONS, OBJ.CAREBYCHK OBJCAREBYCHK, OBJ.USEAUTOID OBJAUTOIDCHK " & vbNewLine & _
				"FROM GRMASTER GR, OBJMASTER OBJ WHERE OBJ.MODCODE=GR.MODCODE AND OBJ.OBJNAME=GR.OBJNAME " & vbNewLine & _
				"AND upper(OBJ.MODCODE) = '" & Replace(Me.ModuleCode, "'", "''") & "' AND upper(OBJ.OBJNAME) = '" & Replace(Me.ObjectName, "'", "''") & "' ORDER BY GR.ODRNUM"

			Dim strMessage As String
			strMessage = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", sSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
			objCoreBO.Message(strMessage)

			' After Message returns, strMessage is parsed, and each /ObjectMessage/ObjData node is
			' treated as one result row.
			xmlObjDefDoc.LoadXml(strMessage)
			xmlMasterNode = xmlObjDefDoc.SelectNodes("/ObjectMessage/ObjData")
			' ReDim takes an upper bound, so the array gets one slot more than there are rows, and
			' that last slot stays Nothing.
			ReDim mv_arrObjGroups(xmlMasterNode.Count)     'Resize récord memory

			For i = 0 To xmlMasterNode.Count - 1
				For J = 0 To xmlMasterNode.Item(i).ChildNodes.Count - 1

					Dim SubNode As XmlNode = xmlMasterNode.Item(i).ChildNodes(J)
					strTmp = SubNode.InnerText.ToString()

					' Each child node names its column in the fldname attribute; columns not
					' listed are ignored, and a node without that attribute throws, which ends in
					' the Catch block.
					Select Case Trim(CType(SubNode.Attributes.GetNamedItem("fldname"), System.Xml.XmlAttribute).Value)
						Case "OBJCAREBYCHK"
							strObjCareByChk = Trim(strTmp)
						Case "OBJAUTOIDCHK"
							strAutoIDChk = Trim(strTmp)
						Case "OBJNAME"
							strOBJNAME = Trim(strTmp)
						Case "CAREBYCHK"
							strCareByChk = Trim(strTmp)
						Case "OBJTITLE"
							strObjCaption = Trim(strTmp)
						Case "EN_OBJTITLE"
							strEN_OBJTITLE = Trim(strTmp)
						Case "OBJBUTTONS"
							strOBJBUTTONS = Trim(strTmp)
						Case "GRNAME"
							strGRNAME = Trim(strTmp)
						Case "GRTYPE"
							strGRTYPE = Trim(strTmp)
						Case "GRCAPTION"
							strGRCAPTION = Trim(strTmp)
						Case "EN_GRCAPTION"
							strEN_GRCAPTION = Trim(strTmp)
						Case "SEARCHCODE"
							strGRSEARCHCODE = Trim(strTmp)
						Case "GRBUTTONS"
							strGRBUTTONS = Trim(strTmp)
					End Select

					SubNode = Nothing
				Next

				'*****************************************************
				'Build Panels and Data Grid for Tab Page
				tabMasterPage = New System.Windows.Forms.TabPage
				tabMasterPage.Name = strGRNAME
				' Any UserLanguage other than "VN" uses the English caption.
				If UserLanguage = "VN" Then
					tabMasterPage.Text = strGRCAPTION
				Else
					tabMasterPage.Text = strEN_GRCAPTION
				End If

				tabMasterPage.Visible = True
				' Group type and search code are packed into the tab's Tag; type "G" with search
				' code "ABC" gives "G[ABC]".
				tabMasterPage.Tag = strGRTYPE & "[" & strGRSEARCHCODE & "]"

				' Counts the sub-buttons added to this page; it is overwritten below with the
				' panel's control index.
				iPNIdx = 0

				pnMasterPanel = New System.Windows.Forms.Panel
				pnMasterPanel.Name = "pn" & strGRNAME
				' Top 33 clears the sub-button row (Top 5 + Height 23); the size set here is
				' replaced once Dock is set below.
				pnMasterPanel.Top = 33
				pnMasterPanel.Width = tabMaster.Width - 100
				pnMasterPanel.Height = tabMaster.Height - 65
				pnMasterPanel.Tag = 0
				pnMasterPanel.AutoScroll = True
				pnMasterPanel.Visible = True


				' For a type "N" group, the search code itself becomes the query passed to
				' GetMasterData; if several groups have type "N", the last one wins.
				If strGRTYPE = "N" Then
					strXSQL = strGRSEARCHCODE
				End If

				If strGRTYPE <> "N" Then

					' Starts at -1 so the first enabled button lands at position 0.
					iBTNPOS = -1

					' GRBUTTONS holds one flag per button position: "N" creates no button, "E"
					' creates an enabled one, and any other character creates a disabled one.
					For J = 0 To strGRBUTTONS.Length - 1
						strButtonFlag = strGRBUTTONS.Substring(J, 1)
						If strButtonFlag <> "N" Then
							btnTabButton = New System.Windows.Forms.Button

							' Positions 1 to 10 give the button its name suffix and resource text;
							' a flag beyond position 10 still creates a button, but with no name
							' or text.
							Select Case (J + 1)
								Case 9
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_Reresh"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubRefresh")
								Case 1
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_View"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubView")
								Case 2
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_Insert"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubInsert")
								Case 3
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_Edit"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubEdit")
								Case 4
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_Delete"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubDelete")
								Case 5
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_First"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubFirst")
								Case 6
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_Previous"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubPrevious")
								Case 7
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_Next"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubNext")
								Case 8
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_Last"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubLast")
								Case 10
									btnTabButton.Name = "btnTabPage_" & strGRNAME & "_Export"
									btnTabButton.Text = mv_resourceManager.GetString("btnSubExport")
							End Select

							btnTabButton.Visible = True
							btnTabButton.Enabled = IIf(strButtonFlag = "E", True, False)
							btnTabButton.Top = 5
							btnTabButton.Height = 23
							btnTabButton.Width = tabpage_Button_POS_WIDTH
							' Only enabled buttons move the slot forward, so with "EEYE" the
							' buttons get Left 5, 70, 70 and 135, and the disabled third button
							' shares the second one's place.
							iBTNPOS += IIf(strButtonFlag = "E", 1, 0)
							btnTabButton.Left = 5 + iBTNPOS * 65
							' The group's row index, which is also its slot in mv_arrObjGroups, is
							' what the shared Button_Click handler receives in Tag.
							btnTabButton.Tag = i
							AddHandler btnTabButton.Click, AddressOf Button_Click

							tabMasterPage.Controls.Add(btnTabButton)
							iPNIdx = iPNIdx + 1
						End If
					Next

					'Process for each Panel (separate for each TABPAGES)
					If strGRSEARCHCODE.Length > 0 Then
						If strGRTYPE = "G" Then
							grdGroup = New GridEx
							columnManagerRow = New Xceed.Grid.ColumnManagerRow
							' Alpha 64 makes the header colour translucent over the grid
							' background.
							columnManagerRow.BackColor = Color.FromArgb(64, 216, 84, 2)
							columnManagerRow.Font = New Font("Tahoma", 8.25!, FontStyle.Bold)
							grdGroup.FixedHeaderRows.Add(columnManagerRow)
							grdGroup.ReadOnly = True

							pnMasterPanel.Controls.Add(grdGroup)

							' The index in the control collection of the corresponding GridEx control is
							' recorded, to be used to set the corresponding data set.
							iGridIDx = pnMasterPanel.Controls.IndexOf(grdGroup)

							grdGroup.Dock = DockStyle.Fill

							' Links the GridEx control event handlers
							AddHandler grdGroup.DoubleClick, AddressOf Grid_DblClick
							' Click handlers are attached to the data row template as well as the
							' grid itself, so both grid-level and cell-level double clicks reach
							' Grid_DblClick.
							For J = 0 To grdGroup.DataRowTemplate.Cells.Count - 1
								AddHandler grdGroup.DataRowTemplate.Cells(J).DoubleClick, AddressOf Grid_DblClick
								AddHandler grdGroup.DataRowTemplate.Cells(J).Click, AddressOf Grid_Click
							Next
							AddHandler grdGroup.DataRowTemplate.KeyUp, AddressOf Grid_KeyUp
						End If
					End If
				End If

				tabMasterPage.Controls.Add(pnMasterPanel)
				' Buttons were added before the panel, so its index equals the number of
				' sub-buttons: with none it is 0 and the panel fills the page, and with three it
				' is 3 and the panel docks at the bottom under the button row.
				iPNIdx = tabMasterPage.Controls.IndexOf(pnMasterPanel)

				If iPNIdx = 0 Then
					pnMasterPanel.Dock = DockStyle.Fill
				Else
					pnMasterPanel.Dock = DockStyle.Bottom
				End If

				' Keeps per-group settings together with the control indexes used later to find
				' this group's grid and panel.
				objGroup = New CGrpMaster
				With objGroup
					.OBJNAME = strSAMODNAME
					.GRNAME = strGRNAME
					.GRTYPE = strGRTYPE
					.SEARCHCODE = strGRSEARCHCODE
					.GRBUTTONS = strGRBUTTONS
					.CAREBYCHK = strCareByChk
					' iGridIDx is not reset per group, so a group without a grid carries the
					' previous grid's index, or 0 before any grid.
					.GRIDIDX = iGridIDx
					.PANELIDX = iPNIdx
				End With

				mv_arrObjGroups(i) = objGroup
				tabMaster.TabPages.Add(tabMasterPage)
			Next

			ReDim Preserve mv_arrObjGroups(xmlMasterNode.Count)


			If UserLanguage = "VN" Then
				' The title comes from the last group row read; every row repeats the same object
				' columns because of the join.
				Me.Text = strObjCaption
			Else
				Me.Text = strEN_OBJTITLE
			End If

			' Places the fixed form buttons 5 pixels below the tab control, all on one row.
			iBTNTop = 5 + tabMaster.Top + tabMaster.Height

			' OBJBUTTONS holds one flag per fixed button, and only "Y" shows that button; for
			' example, "YNNNYYY" shows the link box with Navigate, then OK, Apply and Cancel.
			For J = 0 To strOBJBUTTONS.Length - 1
				strButtonFlag = strOBJBUTTONS.Substring(J, 1)

				Select Case (J + 1)
					Case 1
						btnNavigate.Visible = IIf(strButtonFlag = "Y", True, False)
						cboLink.Visible = btnNavigate.Visible
						cboLink.Top = iBTNTop
						btnNavigate.Top = iBTNTop
					Case 2
						btnExternal.Visible = IIf(strButtonFlag = "Y", True, False)
						btnExternal.Top = iBTNTop
					Case 3
						btnReject.Visible = IIf(strButtonFlag = "Y", True, False)
						btnReject.Top = iBTNTop
					Case 4
						btnApprove.Visible = IIf(strButtonFlag = "Y", True, False)
						btnApprove.Top = iBTNTop
					Case 5
						btnOK.Visible = IIf(strButtonFlag = "Y", True, False)
						btnOK.Top = iBTNTop
					Case 6
						btnApply.Visible = IIf(strButtonFlag = "Y", True, False)
						btnApply.Top = iBTNTop
					Case 7
						btnCancel.Visible = IIf(strButtonFlag = "Y", True, False)
						btnCancel.Top = iBTNTop
				End Select
			Next

			' ExeFlag is applied after the flags, so for ExeFlag 9 Approve is shown and enabled
			' even when its flag says otherwise, while any other value hides it.
			btnOK.Enabled = IIf(ExeFlag = 0, False, True)
			btnApply.Enabled = IIf(ExeFlag = 0, False, True)
			btnApprove.Enabled = IIf(ExeFlag = 9, True, False)
			btnApprove.Visible = IIf(ExeFlag = 9, True, False)
			btnReject.Enabled = IIf(ExeFlag = 0 Or ExeFlag = 1, False, True)

			' Both values come from the last group row read, like the title.
			Me.ObjCareBy = strObjCareByChk
			Me.ObjAutoID = strAutoIDChk

			'*****************************************************
			'Get FLDMASTER information
			'*****************************************************
			strFromCriteria = "upper(MODCODE) = '" & Replace(Me.ModuleCode, "'", "''") & "' AND upper(OBJNAME) = '" & Replace(Me.ObjectName, "'", "''") & "' ORDER BY ODRNUM"
			' This request passes only the criteria text with an empty SQL argument, unlike the
			' first request, which sent a full query.
			strMessage = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", "SA.FLDMASTER", "INQUIRY", "", strFromCriteria, "", "", "", "", "", "", "T", "", "", "VN")

			objCoreBO.Message(strMessage)
			' Keeps the raw field definition XML alongside the parsed document.
			mv_strXMLFldMaster = strMessage

			xmlObjDefDoc.LoadXml(strMessage)
			' The field references the same XmlDocument as the local variable, so clearing the
			' local in Finally does not release it.
			mv_xmlDocumentMaster = xmlObjDefDoc
			mv_ListOfObjDataRef = CommonLibrary.ObjectDataRefHelper.GetListObjDataRef(mv_xmlDocumentMaster)

			xmlMasterNode = xmlObjDefDoc.SelectNodes("/ObjectMessage/ObjData")

			'Loop all records
			ReDim mv_arrObjFields(xmlMasterNode.Count)

			For i = 0 To xmlMasterNode.Count - 1
				'Repeat for the current record:
				'Get database FieldName, Fetch property then assign into suitable info
				'In this level. Some of columns in fetch definition can be assigned
				'with the suitable information. The others will be set the default
				'value and filled in later.
				For J = 0 To xmlMasterNode.Item(i).ChildNodes.Count - 1

					Dim SubNode As XmlNode = xmlMasterNode.Item(i).ChildNodes(J)
					strTmp = SubNode.InnerText.ToString()

					Select Case Trim(CType(SubNode.Attributes.GetNamedItem("fldname"), System.Xml.XmlAttribute).Value)

						Case "FLDNAME"
							strFLDNAME = Trim(strTmp)
						Case "DEFNAME"
							strDEFNAME = Trim(strTmp)
						Case "PDEFNAME"
							strPDEFNAME = Trim(strTmp)
						Case "CAPTION"
							strCapt = Trim(strTmp)
						Case "EN_CAPTION"
							strEN_CAPT = Trim(strTmp)
						Case "ODRNUM"
							' CInt throws on empty or non-numeric text, so one bad ODRNUM or
							' FLDLEN aborts the whole load through the Catch block.
							iODRNUM = CInt(Trim(strTmp))
						Case "FLDTYPE"
							strFLDTYPE = Trim(strTmp)
						Case "FLDMASK"
							strFLDMASK = Trim(strTmp)
						Case "FLDFORMAT"
							strFLDFORMAT = Trim(strTmp)
						Case "FLDLEN"
							iFLDLEN = CInt(Trim(strTmp))
						Case "LLIST"
							strLLIST = Trim(strTmp)
						Case "LCHK"
							strLCHK = Trim(strTmp)
						Case "DEFVAL"
							strDEFVAL = Trim(strTmp)
						Case "VISIBLE"
							blnVisible = IIf(Trim(strTmp) = "Y", True, False)
						Case "DISABLE"
							' The column stores a disable flag, so only "N" makes the field
							' enabled.
							blnEnabled = IIf(Trim(strTmp) = "N", True, False)
						Case "MANDATORY"
							blnMandatory = IIf(Trim(strTmp) = "Y", True, False)
						Case "AMTEXP"
							strAMTEXP = Trim(strTmp)
						Case "VALIDTAG"
							strVALIDTAG = Trim(strTmp)
						Case "LOOKUP"
							strLOOKUP = Trim(strTmp)
						Case "DATATYPE"
							strDATATYPE = Trim(strTmp)
						Case "CTLTYPE"
							strCTLTYPE = Trim(strTmp)
						Case "LOOKUPNAME"
							strLOOKUPNAME = Trim(strTmp)
						Case "SEARCHCODE"
							strSEARCHCODE = Trim(strTmp)
						Case "SRMODCODE"
							strSRMODCODE = Trim(strTmp)
						Case "RISKFLD"
							blnRiskField = IIf(Trim(strTmp) = "Y", True, False)
						Case "GRNAME"
							strFLDGRNAME = Trim(strTmp)
						Case "TAGFIELD"
							strTAGFIELD = Trim(strTmp)
						Case "TAGVALUE"
							strTAGVALUE = Trim(strTmp)
						Case "TAGLIST"
							strTAGLIST = Trim(strTmp)
						Case "TAGUPDATE"
							strTAGUPDATE = Trim(strTmp)
						Case "INVNAME"
							strINVNAME = Trim(strTmp)
						Case "INVFORMAT"
							strINVFORMAT = Trim(strTmp)
						Case "SUBFIELD"
							strSUBFIELD = Trim(strTmp)
						Case "PDEFVAL"
							strPDEFVAL = Trim(strTmp)
						Case "DEFDESC"
							strDEFDESC = Trim(strTmp)
						Case "DEFPARAM"
							strDEFPARAM = Trim(strTmp)
					End Select
					SubNode = Nothing
				Next

				' These checks replace the default only when it equals a token exactly; a token
				' inside longer text is left as it is unless the text starts the <$SQL> path
				' below.
				If String.Compare(strDEFVAL, "<$BRID>") = 0 Then
					strDEFVAL = Me.BranchId
				End If
				If String.Compare(strDEFVAL, "<$TLID>") = 0 Then
					strDEFVAL = Me.TellerId
				End If
				If String.Compare(strDEFVAL, "<$BUSDATE>") = 0 Then
					strDEFVAL = Me.BusDate
				End If
				If String.Compare(strDEFVAL, "<$NEXTDATE>") = 0 Then
					strDEFVAL = Me.NextDate
				End If
				If String.Compare(strDEFVAL, "<$PARENTID>") = 0 Then
					strDEFVAL = Me.ParentValue
				End If
				If String.Compare(strDEFVAL, "<$PARENTOBJ>") = 0 Then
					strDEFVAL = Me.ParentObject
				End If
				If String.Compare(strDEFVAL, "<$PARENTMOD>") = 0 Then
					strDEFVAL = Me.ParentModule
				End If
				If String.Compare(strDEFVAL, "<$KEYVALUE>") = 0 Then
					strDEFVAL = Me.KeyFieldValue
				End If
				If String.Compare(strDEFVAL, "<$OBJNAME>") = 0 Then
					strDEFVAL = Me.ObjectName
				End If
				If String.Compare(strDEFVAL, "<$MODCODE>") = 0 Then
					strDEFVAL = Me.ModuleCode
				End If
				If String.Compare(strDEFVAL, "<$COMPANYCD>") = 0 Then
					strDEFVAL = Me.CompanyCode
				End If
				' A default containing <$SQL> is run as a query: the marker is removed, the tokens
				' are filled in, and the DEFNAME column of the reply becomes the default.
				If strDEFVAL.IndexOf("<$SQL>") >= 0 Then
					Dim xmlDoc As New XmlDocument
					strDEFVAL = Replace(strDEFVAL, "<$SQL>", "")

					' Values filled into the query have their single quotes doubled; for example,
					' BranchId "01" turns "…BRID='<$BRID>'" into "…BRID='01'".
					strDEFVAL = Replace(strDEFVAL, "<$BRID>", Replace(Me.BranchId, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$TLID>", Replace(Me.TellerId, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$BUSDATE>", Replace(Me.BusDate, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$NEXTDATE>", Replace(Me.NextDate, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$PARENTID>", Replace(Me.ParentValue, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$PARENTOBJ>", Replace(Me.ParentObject, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$PARENTMOD>", Replace(Me.ParentModule, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$KEYVALUE>", Replace(KeyFieldValue, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$OBJNAME>", Replace(Me.ObjectName, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$MODCODE>", Replace(Me.ModuleCode, "'", "''"))
					strDEFVAL = Replace(strDEFVAL, "<$COMPANYCD>", Replace(CompanyCode, "'", "''"))
					' REF tokens are resolved through GetRefFieldValueByName and wrapped in quotes
					' here, so the query text must not quote them itself.
					strDEFVAL = Replace(strDEFVAL, "<$REF_MODCODE>", "'" & Replace(GetRefFieldValueByName("<$REF_MODCODE>", "V"), "'", "''") & "'")
					strDEFVAL = Replace(strDEFVAL, "<$REF_ACTYPE>", "'" & Replace(GetRefFieldValueByName("<$REF_ACTYPE>", "V"), "'", "''") & "'")
					strDEFVAL = Replace(strDEFVAL, "<$REF_EVENTCODE>", "'" & Replace(GetRefFieldValueByName("<$REF_EVENTCODE>", "V"), "'", "''") & "'")
					strDEFVAL = Replace(strDEFVAL, "<$REF_CUSTID>", "'" & Replace(GetRefFieldValueByName("<$REF_CUSTID>", "V"), "'", "''") & "'")
					strDEFVAL = Replace(strDEFVAL, "<$REF_CUSTODYCD>", "'" & Replace(GetRefFieldValueByName("<$REF_CUSTODYCD>", "V"), "'", "''") & "'")
					Dim strMessage1 As String
					strMessage1 = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "N", "O", "SA.FLDMASTER", "INQUIRY", strDEFVAL, "", "", "", "", "", "", "", "T", "", "", "VN")
					objCoreBO.Message(strMessage1)
					xmlDoc.LoadXml(strMessage1)

					xmlDefNodes = xmlDoc.SelectNodes("/ObjectMessage/ObjData")
					' When the query returns several rows, the last row's DEFNAME wins; with no
					' rows, strDEFVAL keeps the query text.
					For J = 0 To xmlDefNodes.Count - 1
						For K = 0 To xmlDefNodes.Item(J).ChildNodes.Count - 1
							Dim SubNode As XmlNode = xmlDefNodes.Item(J).ChildNodes(K)
							strTmp = SubNode.InnerText.ToString()

							Select Case Trim(CType(SubNode.Attributes.GetNamedItem("fldname"), System.Xml.XmlAttribute).Value)
								Case "DEFNAME"
									strDEFVAL = Trim(strTmp)
							End Select
							SubNode = Nothing
						Next
					Next
				End If

				' Defaults that reference PREFIXED_REFMASTER are resolved through
				' GetRefFieldValueByName, including a value just returned by a <$SQL> query.
				If strDEFVAL.IndexOf(PREFIXED_REFMASTER) >= 0 Then
					strDEFVAL = GetRefFieldValueByName(strDEFVAL, "V")
				End If

				' Takes a snapshot of the current row values, including any carried over from
				' earlier rows.
				objFieldMaster = New CFieldMaster
				With objFieldMaster
					.FieldName = strFLDNAME
					.ColumnName = strDEFNAME
					.Caption = strCapt
					.EnCaption = strEN_CAPT
					.DisplayOrder = iODRNUM
					.FieldType = strFLDTYPE
					.ControlType = strCTLTYPE
					.InputMask = strFLDMASK
					.FieldFormat = strFLDFORMAT
					.FieldLength = iFLDLEN
					.LookupList = strLLIST
					.LookupCheck = strLCHK
					.DefaultValue = strDEFVAL
					.Visible = blnVisible
					.Enabled = blnEnabled
					.Mandatory = blnMandatory
					.AmtExp = strAMTEXP
					.ValidTag = strVALIDTAG
					.LookUp = strLOOKUP
					.DataType = strDATATYPE
					.LookupName = strLOOKUPNAME
					.SearchCode = strSEARCHCODE
					.SrModCode = strSRMODCODE
					.RiskField = blnRiskField
					.GroupName = strFLDGRNAME
					.TagField = strTAGFIELD
					.TagValue = strTAGVALUE
					.TagList = strTAGLIST
					.TagListData = String.Empty
					.TagLookUpDesc = String.Empty
					.TagUpdate = strTAGUPDATE
					.InvName = strINVNAME
					.InvFormat = strINVFORMAT
					.PDefName = strPDEFNAME
					.PDefValue = strPDEFVAL
					.SubField = strSUBFIELD
					.DefDesc = strDEFDESC
					.DefParam = strDEFPARAM

					' These indexes are -1 because no control is created for the field in this
					' method.
					.GroupIndex = -1
					.TabIndex = -1
					.ControlIndex = -1
				End With

				'Set each row into array
				mv_arrObjFields(i) = objFieldMaster
			Next

			' Preserve with the same bound leaves the array's length and contents unchanged.
			ReDim Preserve mv_arrObjFields(xmlMasterNode.Count)

			' Load all default validity informations of current object form into hashtable
			LoadObjectFieldValidateRules()

			'IF IT IS INQUIRY MODE THE LOAD THE LIST DIRECTLY
			If ExeFlag = 2 Or ExeFlag = 0 Or ExeFlag = 9 Then
				' strXSQL is Nothing when no group has type "N".
				GetMasterData(strXSQL)
			End If
			' The Finally block still runs on this exit.
			Exit Sub

		Catch ex As Exception
			' Write event log file
			strX = "Error source: " & strProcName & vbNewLine & _
						"Error code: " & lErr.ToString() & vbNewLine & _
						"Error message: " & ex.Message & vbNewLine & _
						sSQL

			' The logged text always carries sSQL, which is the group query even when the field
			' load failed. Nothing in this method assigns lErr, so the logged code is 0.
			LogError.Write(strX, EventLogEntryType.Error)
			' Show error to user here
			MsgBox(ResourceManager.GetString("InitDialogFailed"), MsgBoxStyle.Information, "FlexCustodian")
		Finally
			' Releases the local references on both success and failure; the form's fields keep
			' their own references.
			xmlObjDefDoc = Nothing
			objCoreBO = Nothing
		End Try
	End Sub

End Class

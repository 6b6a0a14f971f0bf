Imports MigrationTool.DBModule
Imports System.Data.SqlClient
Namespace JalmedorLicense
''' <summary>
''' Holds one product's license state for the registration tables in the TfsIntegration database. A
''' caller sets ConectingString, GUID and Product first, since every public method stops early while
''' either of the first two is empty. LicenseValidation then drives Get_AvailableLimits, NewLicense
''' and CreateKey, and the outcome is left in Validate.
''' </summary>
Public Class TFSProductKey
    Dim mConectingString As String
    Dim mProduct As String
    Dim mProductName As String = ""
    Dim mValidate As String = ""
    ''' <summary>
    ''' Each key is encrypted with the GUID as a parameter, so a key only decrypts for the GUID it
    ''' was made for.
    ''' </summary>
    Dim mGUID As String
    ''' <summary>
    ''' Set by RegistryFound and used as fk_registration_entry_id in every attribute query, so
    ''' RegistryFound must succeed before any attribute read or write.
    ''' </summary>
    Dim mID As Integer
    Dim mRegistraionFound As Boolean
    Dim mCounterUsed As Long
    Dim mLimit As Long
    Dim mAvailableLimit As Long
    Dim mLicensemsg As String
    Dim mUnlimited As Boolean
    ''' <summary>
    ''' When above zero, CounterUpdate returns at once and Get_AvailableLimits reports one available
    ''' unit without reading the counter.
    ''' </summary>
    Dim mTrialLimits As Long = 0
    Dim mTrial As Boolean = False
    Dim mTBdays As Integer
    Dim mTBadays As Integer
    Dim mTbdate As Date
    Dim mLicenseON As String = ""
    Dim Sqlstr As String
    Public ReadOnly Property LicenseOn() As String
        Get
            Return mLicenseON
        End Get
    End Property
    Public ReadOnly Property Trial() As Boolean
        Get
            Return mTrial
        End Get
    End Property
    Public ReadOnly Property RegistraionFound() As Boolean
        Get
            Return mRegistraionFound
        End Get
    End Property
    Public Property Unlimited() As Boolean
        Get
            Return mUnlimited
        End Get
        Set(ByVal Value As Boolean)
            mUnlimited = Value
        End Set
    End Property
    Public ReadOnly Property Licensemsg() As String
        Get
            Return mLicensemsg
        End Get
    End Property
    Public Property GUID() As String
        Get
            Return mGUID
        End Get
        Set(ByVal Value As String)
            mGUID = Value
        End Set
    End Property
    Public Property TrialLimits() As Long
        Get
            Return mTrialLimits
        End Get
        Set(ByVal Value As Long)
            mTrialLimits = Value
        End Set
    End Property
    Public ReadOnly Property AvailableLimit() As Long
        Get
            Return mAvailableLimit
        End Get
    End Property
    Public ReadOnly Property Limit() As Long
        Get
            Return mLimit
        End Get
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            Return mID
        End Get
    End Property
    Public Property Validate() As String
        Get
            Return mValidate
        End Get
        Set(ByVal Value As String)
            mValidate = Value
        End Set
    End Property
    Public ReadOnly Property CounterUsed() As Long
        Get
            Return mCounterUsed
        End Get
    End Property
    Public Property ConectingString() As String

        Get
            Return mConectingString
        End Get
        Set(ByVal Value As String)
            mConectingString = Value
        End Set
    End Property

    Public Property Product() As String
        Get
            Return mProduct
        End Get
        Set(ByVal Value As String)
            mProduct = Value
        End Set
    End Property
    Public Property ProductName() As String
        Get
            Return mProductName
        End Get
        Set(ByVal Value As String)
            mProductName = Value
        End Set
    End Property
    ''' <summary>
    ''' The argument is either the literal "TRIAL" or "FULLTRIAL" (compared case-sensitively), or a
    ''' key to decrypt. Registration reuses the result of the duplicate query as the template for
    ''' the inserted row, then creates the usage counter. Every path reports through mValidate.
    ''' </summary>
    Public Sub CreateKey(ByVal mEncryptKey1 As String)

        If mConectingString = "" Then
            Exit Sub
        End If
        If mGUID = "" Then
            Exit Sub
        End If
        Dim mDecryptNew As String
        Dim oDS As DataSet = Nothing
        Dim mTrialName As String
        Dim oDRCopyTo As DataRow
        Dim oAdp As SqlDataAdapter = Nothing
        Try
            ' With mProduct "ST" this gives "TRST20", and the FULLTRIAL branch gives "TFST05". The
            ' two characters after the product code are read later by Get_pLimit as the limit.
            mTrialName = "TR" + mProduct + "20"
            Select Case mEncryptKey1
                Case "TRIAL"
                    mProductName = mTrialName
                Case "FULLTRIAL"
                    mTrialName = "TF" + mProduct + "05"
                    mProductName = mTrialName
            End Select

            If mEncryptKey1.Equals("TRIAL") Or mEncryptKey1.Equals("FULLTRIAL") Then
                mProductName = mTrialName
                mEncryptKey1 = ProductKey.Encrypt(mProductName, "PASSPHRASE_HERE", mGUID, "IV_PLACEHOLDER16", "SHA1", 2, 256)
                ' The slice uses the current product code's length, so it yields the same code
                ' back: "TRST20".Substring(2, 2) is "ST".
                mProduct = mProductName.Substring(2, mProduct.Length)

            Else
                mProductName = ProductKey.Decrypt(mEncryptKey1, "PASSPHRASE_HERE", mGUID, "IV_PLACEHOLDER16", "SHA1", 2, 256)

                ' A decrypted name must carry one of the four accepted codes right after its
                ' two-character prefix. Otherwise the key is rejected before anything touches the
                ' database.
                mProduct = mProductName.Substring(2, mProduct.Length)
                Select Case mProduct
                    Case "ST", "SW", "SC", "WI"
                    Case Else
                        MsgBox("License Key option Mismatch")
                        mValidate = "License Key option Mismatch"
                        Exit Sub
                End Select
            End If

            ' Passing True creates the registry row if it is missing, which also sets mID.
            If Not RegistryFound(True) Then
                mValidate = "Jalmedor Registry Not Found"
                Exit Sub
            End If

            If mProductName = mTrialName Then
                ' A trial is refused when any stored name contains the product code anywhere
                ' except at its start. That covers an earlier "TRST20" or a licensed key, but not
                ' the "ST_Event" counter.
                Sqlstr = "select * from TfsIntegration.dbo.tbl_registration_extended_attributes where fk_registration_entry_id = " & mID & " and name like '%" & SqlText(mProduct) & "%' and name not like '" & SqlText(mProduct) & "%'"

                oDS = New DataSet
                oAdp = MyUsqlAdapter(Sqlstr, mConectingString)
                oAdp.Fill(oDS)

                If oDS.Tables(0).Rows.Count > 0 Then
                    mValidate = "License Allready Found you can't add Trial version"
                    Exit Sub
                End If

            End If

            ' The stored value is the key encrypted a second time with fixed parameters.
            ' Get_AvailableLimits undoes this with two nested Decrypt calls in reverse order.
            mDecryptNew = ProductKey.Encrypt(mEncryptKey1, "PASSPHRASE_HERE", "PASSPHRASE_HERE", "IV_PLACEHOLDER16", "SHA1", 2, 256)
            ' A duplicate requires both the name and the doubly encrypted value to match, so
            ' re-entering the same key is rejected.
            Sqlstr = "select * from TfsIntegration.dbo.tbl_registration_extended_attributes where fk_registration_entry_id = " & mID & " and name = '" & SqlText(mProductName) & "' and value = '" & SqlText(mDecryptNew) & "'"

            oDS = New DataSet
            oAdp = MyUsqlAdapter(Sqlstr, mConectingString)
            oAdp.Fill(oDS)
            If oDS.Tables(0).Rows.Count > 0 Then
                mValidate = "License Allready Found"
                Exit Sub
            End If
            ' mTrialName is assigned at the start of the method, so this branch runs on every
            ' registration that gets this far.
            If mTrialName <> "" Then

                Sqlstr = "delete  from TfsIntegration.dbo.tbl_registration_extended_attributes where fk_registration_entry_id = " & mID & " and  name like 'TR" & SqlText(mProduct) & "%'"
                Qryexe(Sqlstr, mConectingString)
                ' Each underscore matches any single character, so this removes every name whose
                ' fifth and sixth characters are "DT", which is the time-bound key form.
                Sqlstr = "delete  from TfsIntegration.dbo.tbl_registration_extended_attributes where fk_registration_entry_id = " & mID & " and  name like '____DT%'"
                Qryexe(Sqlstr, mConectingString)
            End If
            ' The empty table from the duplicate check supplies the column schema, and the same
            ' adapter performs the insert.
            oDRCopyTo = oDS.Tables(0).NewRow()
            oDRCopyTo("fk_registration_entry_id") = mID
            oDRCopyTo("Name") = mProductName
            oDRCopyTo("Value") = mDecryptNew
            oDS.Tables(0).Rows.Add(oDRCopyTo)
            oAdp.Update(oDS)
            ' Creates the product's "_Event" counter at zero when it is missing. An existing
            ' counter is only read.
            CounterUpdate(0, True)

            mValidate = "License Registred"
        Catch ex As Exception
            mValidate = "<CreateKey> Failed"

        Finally
            oDRCopyTo = Nothing
            oDS = Nothing
            oAdp = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' The usage counter is stored under the product code plus "_Event", and its value is encrypted
    ''' with the counter name in place of the GUID. A CounterAdd of zero only loads mCounterUsed.
    ''' ADD decides whether a missing counter is created or reported.
    ''' </summary>
    Public Sub CounterUpdate(ByVal CounterAdd As Long, ByVal ADD As Boolean)
        If mConectingString = "" Then
            Exit Sub
        End If
        If mGUID = "" Then
            Exit Sub
        End If
        Dim oDS As DataSet = Nothing
        Dim mProductCounter As String
        Dim oDRCopyTo As DataRow
        Dim oAdp As SqlDataAdapter = Nothing
        If mTrialLimits > 0 Then
            Exit Sub
        End If
        mProductCounter = mProduct & "_Event"
        ' mProductName must already hold a name for this product, for example one set by CreateKey
        ' or Get_AvailableLimits.
        If mProduct <> mProductName.Substring(2, mProduct.Length) Then
            MsgBox("License Key option Mismatch")
            mValidate = "License Key option Mismatch"
            Exit Sub
        End If
        Try

            Sqlstr = "select * from TfsIntegration.dbo.tbl_registration_extended_attributes where fk_registration_entry_id = " & mID & " and  name = '" & SqlText(mProductCounter) & "'"
            oDS = New DataSet
            oAdp = MyUsqlAdapter(Sqlstr, mConectingString)
            oAdp.Fill(oDS)

            ' With ADD False a missing counter leaves "Counter Not Found". Get_AvailableLimits
            ' treats that as a failure unless the license is unlimited.
            If oDS.Tables(0).Rows.Count <= 0 Then
                If ADD Then
                    oDRCopyTo = oDS.Tables(0).NewRow()
                    oDRCopyTo("fk_registration_entry_id") = mID
                    oDRCopyTo("Name") = mProductCounter
                    oDRCopyTo("Value") = ProductKey.Encrypt("0", "PASSPHRASE_HERE", mProductCounter, "IV_PLACEHOLDER16", "SHA1", 2, 256)
                    mCounterUsed = 0
                    oDS.Tables(0).Rows.Add(oDRCopyTo)
                    oAdp.Update(oDS)
                Else
                    mValidate = "Counter Not Found"
                End If
                Exit Sub
            End If
            oDRCopyTo = oDS.Tables(0).Rows(0)

            mCounterUsed = CLng(ProductKey.Decrypt(oDRCopyTo.Item("Value").ToString(), "PASSPHRASE_HERE", mProductCounter, "IV_PLACEHOLDER16", "SHA1", 2, 256))

            If CounterAdd > 0 Then
                ' For example, a stored 40 plus a CounterAdd of 5 writes an encrypted "45" back to
                ' the row.
                mCounterUsed = mCounterUsed + CounterAdd
                Sqlstr = "Update TfsIntegration.dbo.tbl_registration_extended_attributes set value = '" & SqlText(ProductKey.Encrypt(CStr(mCounterUsed), "PASSPHRASE_HERE", mProductCounter, "IV_PLACEHOLDER16", "SHA1", 2, 256)) & "' where fk_registration_entry_id = " & mID & " and  name = '" & SqlText(mProductCounter) & "'"
                Qryexe(Sqlstr, mConectingString)
            End If
            ' A blank mValidate signals success to callers that test it.
            mValidate = ""

        Catch ex As Exception
            mValidate = "<CounterUpdate> " & ex.Message
        Finally
            oDRCopyTo = Nothing
            oDS = Nothing
            oAdp = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Sums the limits of all stored keys for the product and subtracts the usage counter. It sets
    ''' mLimit, mTrial, mTrialLimits, mUnlimited and mAvailableLimit, and leaves "OK" or a reason in
    ''' mValidate. For example, two keys worth 100 and 50 with 120 used leave 30 available, which
    ''' gives "OK".
    ''' </summary>
    Public Sub Get_AvailableLimits()

        If mConectingString = "" Then
            Exit Sub
        End If
        If mGUID = "" Then
            Exit Sub
        End If

        Dim oDS As DataSet = Nothing
        Dim oDRCopyTo As DataRow
        Dim PrevLimit As Long
        Dim oAdp As SqlDataAdapter = Nothing
        Try
            PrevLimit = 0
            mLimit = 0
            If Not RegistryFound(False) Then
                mValidate = "Jalmedor Registry Not Found"
                Exit Sub
            End If

            ' In LIKE the underscore is a wildcard, so this skips every name ending in any one
            ' character followed by "Event".
            Sqlstr = "select * from TfsIntegration.dbo.tbl_registration_extended_attributes where fk_registration_entry_id = " & mID & " and name not like '%_Event' and name like '%" & SqlText(mProduct) & "%'"

            oDS = New DataSet
            oAdp = MyUsqlAdapter(Sqlstr, mConectingString)
            oAdp.Fill(oDS)

            If oDS.Tables(0).Rows.Count <= 0 Then
                mValidate = "Jalmedor " & mProduct & " Registry ID Not Found "
                Exit Sub
            End If
            ' Stays True only when every decoded name starts with "T". A single non-trial key
            ' clears it below.
            mTrial = True
            For Each oDRCopyTo In oDS.Tables(0).Rows
                Try
                    ' The outer Decrypt reverses the fixed-parameter layer added in CreateKey, and
                    ' the inner one uses the GUID. A row that fails either step is skipped.
                    mProductName = ProductKey.Decrypt(ProductKey.Decrypt(oDRCopyTo.Item("Value").ToString(), "PASSPHRASE_HERE", "PASSPHRASE_HERE", "IV_PLACEHOLDER16", "SHA1", 2, 256), "PASSPHRASE_HERE", GUID, "IV_PLACEHOLDER16", "SHA1", 2, 256)

                Catch ex As Exception

                    Continue For
                End Try

                If NVL(mProductName, "") = "" Then Continue For
                PrevLimit = Get_pLimit()
                ' These are reset for each row, so apart from the early exit they end up
                ' reflecting the last row processed.
                mTrialLimits = 0
                mUnlimited = False
                ' Only "TR" names count as trials with a revision limit. A "TF" name such as
                ' "TFST05" adds 5 to mLimit but still starts with "T", so mTrial is kept.
                If mProductName.Substring(0, 2) = "TR" Then
                    mTrialLimits = PrevLimit
                    mUnlimited = True
                Else
                    ' A result of 0 comes from a time-bound key still within its window, or from a
                    ' literal 0 limit, and means unlimited. A result of -1, from an expired or
                    ' unreadable key, adds nothing.
                    If PrevLimit = 0 Then
                        mUnlimited = True
                    ElseIf PrevLimit > 0 Then
                        mLimit = mLimit + PrevLimit
                    End If
                End If

                If mProductName.Substring(0, 1) <> "T" Then
                    mTrial = False
                    If mUnlimited Then
                        Exit For
                    End If
                End If
            Next
            If mTrialLimits > 0 Then
                mAvailableLimit = 1
            Else


                ' Reads the counter without creating it.
                CounterUpdate(0, False)
                If Not mUnlimited And mValidate <> "" Then
                    Exit Sub
                End If

                If Not mUnlimited Then mAvailableLimit = mLimit - mCounterUsed
            End If

            If mAvailableLimit > 0 Or mUnlimited Then
                mValidate = "OK"

            Else
                mValidate = "License is Expired"
                Exit Sub
            End If
        Catch ex As Exception
            mValidate = "<Get_AvailableLimits> " & ex.Message
            Exit Sub

        Finally
            oDRCopyTo = Nothing
            oDS = Nothing
            oAdp = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Reads the limit from the text after the two-character prefix and the product code. For
    ''' "XXST500" with product "ST" that is 500. A "DT" form holds a day count, then the start day,
    ''' month and two-digit year (taken as 2000 plus the value), each two digits. That form returns
    ''' 0 while still within its window. Any failure leaves -1 and a message in mValidate.
    ''' </summary>
    Private Function Get_pLimit() As Long
        Get_pLimit = -1
        mTBadays = 0
        mTBdays = 0
        Dim mday As Integer
        Dim startDate As Date
        Dim myear As Integer
        Dim mmonth As Integer
        Try
            ' Only names longer than the product code plus four characters can hold the "DT"
            ' marker. Shorter names go straight to the numeric parse.
            If mProductName.Length > mProduct.Length + 4 Then
                If mProductName.Substring(mProduct.Length + 2, 2).ToString = "DT" Then
                    mTBdays = CInt(mProductName.Substring(mProduct.Length + 4, 2).ToString)
                    mday = CInt(mProductName.Substring(mProduct.Length + 6, 2).ToString)
                    mmonth = CInt(mProductName.Substring(mProduct.Length + 8, 2).ToString)
                    myear = CInt(mProductName.Substring(mProduct.Length + 10, 2).ToString)
                    startDate = New Date(myear + 2000, mmonth, mday)
                    mTbdate = startDate.AddDays(mTBdays)
                    mTBadays = (Now.Date - startDate).Days

                    ' With a day count of 30, 31 elapsed days, or a start date in the future,
                    ' counts as over and the result stays -1.
                    If mTBadays > mTBdays Or mTBadays < 0 Then
                        mValidate = mTBadays & " days Time Bound Limit is Over"
                    Else
                        Get_pLimit = 0
                    End If
                    Exit Function
                End If
            End If

            ' A non-numeric tail throws, which leaves -1 and the message set below.
            Get_pLimit = CLng(mProductName.Substring(mProduct.Length + 2).ToString)
        Catch ex As Exception
            mValidate = "<Get_pLimit> " & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Finds the row of type 'Jalmedor' and stores its id in mID. When Add is True and no row
    ''' exists, it inserts one and queries again, so the id assigned by the database is read back.
    ''' With Add False, a missing row returns False.
    ''' </summary>
    Public Function RegistryFound(ByVal Add As Boolean) As Boolean
        Dim oDS As DataSet
        Dim oDR As DataRow
        Dim oAdp As SqlDataAdapter = Nothing
        Try
            RegistryFound = False

            mLicensemsg = "IF you want License Key,please send <" & mGUID & "> to licensing@vendor.example"
            While 1
                Sqlstr = "select * from TfsIntegration.dbo.tbl_registry_entry where type = 'Jalmedor'"


                oAdp = MyUsqlAdapter(Sqlstr, mConectingString)
                oDS = New DataSet
                oAdp.Fill(oDS)

                If oDS.Tables(0).Rows.Count > 0 Then
                    Exit While

                ElseIf Add = False Then
                    Exit Function
                End If

                oDR = oDS.Tables(0).NewRow()
                oDR("type") = "Jalmedor"
                oDS.Tables(0).Rows.Add(oDR)
                oAdp.Update(oDS)
            End While
            ' Only the first matching row's id is used.
            mID = CInt(oDS.Tables(0).Rows(0)("id"))

            If mID = 0 Then Exit Function
            RegistryFound = True
        Catch ex As Exception
            mValidate = "<RegistryFound> " & ex.Message
        Finally
            oDR = Nothing
            oDS = Nothing
            oAdp = Nothing
        End Try
        ' Cached for NewLicense, which offers the trial hint only while no registry row has been
        ' found.
        mRegistraionFound = RegistryFound
    End Function

    ''' <summary>
    ''' Loops until the limits read as OK, or the user stops entering keys. The result is True
    ''' whenever the ValidationDone label is reached without an exception, so the outcome lives in
    ''' Validate rather than in the return value.
    ''' </summary>
    Public Function LicenseValidation() As Boolean
        LicenseValidation = False
        Try


            Do While 1
                Get_AvailableLimits()
                If Not mValidate.Equals("OK") Then
                    Add_msg("")
                    Add_Errors1(mValidate, ErrorColor)
                    Add_Errors1(mLicensemsg, Color.BlueViolet)

                    ' A successful registration repeats the check with the new key.
                    If NewLicense() Then Continue Do
                End If
                If Not mValidate.Equals("OK") Then
                    GoTo ValidationDone
                End If
                If mTrialLimits > 0 Then
                    If MsgBox("You are using trail version with Limit of " & mTrialLimits & " Revisions" & vbCr & "Do you want to update License Version", MsgBoxStyle.YesNo, "Trial Version") = MsgBoxResult.Yes Then
                        ' After a new key is entered the loop runs again, so the trial prompt
                        ' reappears until the user declines or the key is no longer a trial.
                        NewLicense()

                    Else

                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            Add_msg("")
ValidationDone:
            LicenseValidation = True
            ' With product "ST", a name whose second character is "R", such as "TRST20", counts by
            ' revision. Other ST names count by server items, and every other product counts by
            ' projects.
            If mProduct = "ST" And mProductName <> "" Then
                If mProductName.Substring(1, 1) = "R" Then
                    mLicenseON = "Revision"
                Else
                    mLicenseON = "Server Items"
                End If
            Else
                mLicenseON = "Projects"
            End If
        Catch ex As Exception
            Add_Errors1("LicenseValidation....." & ex.Message, ErrorColor)
        Finally
            ' Declining is not final: accepting this prompt gives an in-memory trial of 100
            ' revisions and sets "OK". Nothing is written to the database for it.
            If mValidate <> "OK" Then

                If MsgBox("Are you sure to trial", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    mProductName = "TR" & mProduct
                    mTrialLimits = 100
                    mUnlimited = True
                    mValidate = "OK"
                    Add_Errors1("Trail Version ..." & mProductName & " ..Revisions " & mTrialLimits, Color.Black)
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds the status line from the fields that Get_AvailableLimits and Get_pLimit fill in, so
    ''' it is only meaningful after those calls.
    ''' </summary>
    Private Sub Add_msg(ByVal addmsg As String)
        Dim mMsg As String
        mMsg = mProduct & " GUID <" & mGUID + ">"
        If mTrial Then
            mMsg = mMsg & " Trial "
        End If
        If mTrialLimits > 0 Then
            mMsg = mMsg & mTrialLimits & " Revesions "

        End If
        If mCounterUsed > 0 Then
            mMsg = mMsg & " backup used " & mCounterUsed
        End If
        If mUnlimited Then
            mMsg = mMsg & " Unlimited License"
            If mTBdays > 0 Then
                If mTBadays <= mTBdays Then
                    mMsg = mMsg & vbCr & mTBdays & " days time bound limit solution, it will expire on " & mTbdate.ToLongDateString
                End If
            End If
        Else
            If mTBdays > 0 Then
                If mTBadays > mTBdays Then
                    mMsg = mMsg & " " & mTBdays & " days time bound limit has been expired on " & mTbdate.ToLongDateString
                End If
            End If
            If mLimit > 0 Then
                mMsg = mMsg & " limit " & mLimit
            Else
                mMsg = mMsg & " limit not Found"
            End If
        End If

        Add_Errors1(mMsg & addmsg, Color.Brown)
    End Sub
    ''' <summary>
    ''' Returns True only when mValidate is blank after CreateKey. Otherwise the message is shown
    ''' and False is returned.
    ''' </summary>
    Public Function NewLicense() As Boolean
        Dim mInput As String = ""
        Dim msg As String = "Please Enter your License Number :"
        NewLicense = False
        If mRegistraionFound = False Then
            msg = msg & vbCrLf & "For Trial Enter Trial "
        End If
        ' The default text is one space, so Trim turns both an untouched box and a cancel into an
        ' empty entry, and CreateKey is not called.
        mInput = InputBox(msg, "License Number", " ")
        If Not Trim(mInput) = "" Then
            CreateKey(mInput)
            If mValidate = "" Then

                NewLicense = True
            Else
                Add_Errors1(mValidate, ErrorColor)
                Exit Function
            End If

        End If

    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. Nothing becomes
    ''' an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function

End Class
End Namespace

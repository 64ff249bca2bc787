Imports PrireVik.Database.SQL_DB_Connector

''' <summary>
''' Every public method follows the same pattern. It builds an ArrayList of parameters, runs one
''' stored procedure through mobjDBConnector, and returns data or True on success and Nothing or
''' False on failure, with the reason in CurrentError. Error text uses two codes per method. The 200
''' code marks an exception returned by RunStoredProcedure, and the 100 code marks an exception
''' thrown inside the method itself.
''' </summary>
Public Class clsSQL

    Dim CRLF As String
    ''' <summary>
    ''' Holds the message from the most recent failure in any method of this instance. Only failure
    ''' paths assign it, and nothing clears it on success. After a True or non-Nothing result it may
    ''' still hold an older message, so callers should test the return value first and read
    ''' CurrentError only when that value shows a failure.
    ''' </summary>
    Dim mstrCurrentError As String

    ''' <summary>
    ''' The four connection fields start as Nothing, and only initAmpyObject reads them, copying
    ''' them into a new connector. The properties below pass values straight through to these fields
    ''' without validation, so the connector receives exactly what is stored here when it is built.
    ''' </summary>
    Dim mstrDatabase As String
    Dim mstrServername As String
    Dim mstrUsername As String
    Dim mstrPassword As String

    ''' <summary>
    ''' Every method of this instance shares this one connector. Each method creates it on demand
    ''' when the field is Nothing, and only GetDisplaysMsgs sets it back to Nothing. Apart from that
    ''' method, all calls therefore reuse the same connector and the settings it was built with.
    ''' </summary>
    Dim mobjDBConnector As clsConnection


    'Retrieve Error Message for Quary
    Public ReadOnly Property CurrentError() As String
        Get
            ' Reading this property has no side effect, and it does not reset the stored message,
            ' so repeated reads return the same text until another method fails.
            Return mstrCurrentError
        End Get
    End Property

    'Property that returns/sets SQL ServerName
    Public Property ServerName() As String
        Get
            Return mstrServername
        End Get
        Set(ByVal Value As String)
            mstrServername = Value
        End Set
    End Property

    'Property that returns/sets SQL Database
    Public Property Database() As String
        Get
            Return mstrDatabase
        End Get
        Set(ByVal Value As String)
            mstrDatabase = Value
        End Set
    End Property

    'Property that returns/sets SQL Database Username
    Public Property DatabaseUsername() As String
        Get
            Return mstrUsername
        End Get
        Set(ByVal Value As String)
            mstrUsername = Value
        End Set
    End Property

    'Property that returns/sets SQL Database Password
    Public Property DatabasePassword() As String
        Get
            Return mstrPassword
        End Get
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    'Read Meter List
    Public Function GetMeterList()
        Dim objParamNames As ArrayList
        Dim dtrData As SqlClient.SqlDataReader = Nothing
        Dim dtsTable As DataSet
        Dim eException As Exception

        ' No parameters are added here, and the list is never passed. The call below uses the
        ' RunStoredProcedure overload that takes only the procedure name and the DataSet to fill.
        Const STR_PROCEDURENAME As String = "GetMeterList"
        Dim strErrorCode As String = ""

        Try
            objParamNames = New ArrayList
            dtsTable = New DataSet
            ' The connector is built here on first use. An exception from building it, or from the
            ' call below, lands in the catch, and the method returns Nothing with a message that
            ' has no code prefix.
            If mobjDBConnector Is Nothing Then initAmpyObject()
            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, dtsTable)
            If eException Is Nothing Then
                ' The function has no As clause, so the DataSet is returned as Object and a
                ' failure returns Nothing. Callers must test for Nothing and cast the result
                ' before using it.
                Return dtsTable
            Else
                ' strErrorCode is empty, so this message has no code prefix. For example, it reads
                ' "GetMeterList:<message>", and the catch below gives "GetMeterList<message>".
                mstrCurrentError = strErrorCode & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            ' The Finally blocks in this class only set locals to Nothing. None of them closes a
            ' reader or a connection or disposes a DataSet, so the caller takes charge of whatever
            ' is returned.
            objParamNames = Nothing
            dtsTable = Nothing
            eException = Nothing
        End Try
    End Function

    'Retrieve Legend Presets 
    Public Function GetLegendPresets(ByVal strLegendFormat As String, ByVal strLegendType As String, ByVal blnNewOBIS As Boolean)
        Dim objParamNames As ArrayList
        Dim dtrData As SqlClient.SqlDataReader = Nothing
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetLegendPresets"

        ' ALAT100 marks an exception thrown inside this method, and ALAT200 marks a failure
        ' returned by the connector. GetAccessLevelsAttributes uses the same pair, so only the
        ' procedure name in the message tells the two methods apart.
        Const STR_CRITICALERROR1 As String = "ALAT100:"
        Const STR_CRITICALERROR2 As String = "ALAT200:"

        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            ' The connector is built before the CInt conversions below. A call that then fails on
            ' bad input still leaves a connector in place, and later calls reuse it.
            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' CInt throws on an empty or non-numeric string. That is caught below as ALAT100, and
            ' Nothing is returned without running the procedure.
            mobjDBConnector.AddParamToCollection(objParamNames, "@LegendFormat", SqlDbType.Int, ParameterDirection.Input, 4, CInt(strLegendFormat))
            mobjDBConnector.AddParamToCollection(objParamNames, "@LegendType", SqlDbType.Int, ParameterDirection.Input, 4, CInt(strLegendType))
            ' The Boolean is bound as Bit with size 1, so True reaches the procedure as 1 and
            ' False as 0.
            mobjDBConnector.AddParamToCollection(objParamNames, "@NewOBISLegend", SqlDbType.Bit, ParameterDirection.Input, 1, blnNewOBIS)

            ' This overload takes the parameter list and fills dtrData through its third argument.
            ' It reports failure by returning an Exception object, and a Nothing return means
            ' success. That is why the result is tested with Is Nothing rather than caught.
            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, dtrData)

            If eException Is Nothing Then
                ' The function has no As clause, so the reader goes back as Object. Nothing in
                ' this class reads or closes the reader, so the caller must consume it and close
                ' it.
                Return dtrData
            Else
                ' A failure returned by the connector reads "ALAT200:GetLegendPresets:<message>".
                ' The catch below has no colon before the message, so a thrown error reads
                ' "ALAT100:GetLegendPresets<message>".
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            ' Return has already evaluated dtrData before Finally runs, so setting the local to
            ' Nothing does not affect the reader the caller receives.
            dtrData = Nothing
            eException = Nothing
        End Try

    End Function

    'Retrieve Access Levels Attributes
    Public Function GetAccessLevelsAttributes()
        Dim objParamNames As ArrayList
        Dim dtrData As SqlClient.SqlDataReader = Nothing
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetAccessLevelsAttributes"

        Const STR_CRITICALERROR1 As String = "ALAT100:"
        Const STR_CRITICALERROR2 As String = "ALAT200:"

        ' With no parameters, an empty ArrayList is still passed so the overload that returns a
        ' reader is used.
        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            If mobjDBConnector Is Nothing Then initAmpyObject()

            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, dtrData)

            If eException Is Nothing Then
                ' On success the caller receives the same kind of open reader as from
                ' GetLegendPresets, typed as Object, and it must read and close it in the same
                ' way.
                Return dtrData
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            dtrData = Nothing
            eException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up rows for one hardware string through GetCrossReference. It returns the open
    ''' SqlDataReader as Object, or Nothing with METE100 or METE200 in CurrentError. The hardware
    ''' string is passed to AddParamToCollection as given, because nothing here checks it.
    ''' </summary>
    Public Function GetCrossReference(ByVal strHWString As String)
        Dim objParamNames As ArrayList
        Dim dtrData As SqlClient.SqlDataReader = Nothing
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetCrossReference"

        Const STR_CRITICALERROR1 As String = "METE100:"
        Const STR_CRITICALERROR2 As String = "METE200:"

        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' The hardware string is bound as VarChar with size 500.
            mobjDBConnector.AddParamToCollection(objParamNames, "@HardwareString", SqlDbType.VarChar, ParameterDirection.Input, 500, strHWString)

            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, dtrData)

            If eException Is Nothing Then
                Return dtrData
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            dtrData = Nothing
            eException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Passes a software-bytes value and one channel number to GetERRegDescriptions. It returns the
    ''' open reader as Object, or Nothing with an MD code in CurrentError.
    ''' </summary>
    Public Function GetERChannelDescriptions(ByVal SWBytes As Long, ByVal ERChannel As Integer)
        Dim objParamNames As ArrayList
        Dim dtrData As SqlClient.SqlDataReader = Nothing
        Dim eException As Exception

        ' The procedure name differs from the method name. Error text therefore reads
        ' "MD200:GetERRegDescriptions:..." rather than naming GetERChannelDescriptions.
        Const STR_PROCEDURENAME As String = "GetERRegDescriptions"

        Const STR_CRITICALERROR1 As String = "MD100:"
        Const STR_CRITICALERROR2 As String = "MD200:"

        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' These bindings give no size, so the form of AddParamToCollection without a size
            ' argument is used. The Long goes in as BigInt and the Integer as Int, each as wide as
            ' its VB type, so no value is narrowed.
            mobjDBConnector.AddParamToCollection(objParamNames, "@SWBytes", SqlDbType.BigInt, ParameterDirection.Input, SWBytes)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel", SqlDbType.Int, ParameterDirection.Input, ERChannel)

            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, dtrData)

            If eException Is Nothing Then
                Return dtrData
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            dtrData = Nothing
            eException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends eighteen inputs to GetDisplayMgsV2 and returns the open reader as Object, or Nothing
    ''' with a DISP code in CurrentError. This is the only method in the class that sets the shared
    ''' connector back to Nothing when it ends, on success and on failure alike.
    ''' </summary>
    Public Function GetDisplaysMsgs(ByVal CoreMeterId As Integer, ByVal MeterFamilyID As Integer, ByVal SWBytes As Long, ByVal HWBytes As Long, ByVal ErBytes As Long, ByVal RetrieveAll As Boolean, ByVal RateSel As Integer, ByVal intERCh1 As Long, ByVal intERCh2 As Long, ByVal intERCh3 As Long, ByVal intERCh4 As Long, ByVal intERCh5 As Long, ByVal intERCh6 As Long, ByVal intERCh7 As Long, ByVal intERCh8 As Long, ByVal intERCh9 As Long, ByVal intERCh10 As Long, ByVal intDisplay As Integer)
        Dim objParamNames As ArrayList
        Dim dtrData As SqlClient.SqlDataReader = Nothing
        Dim eException As Exception

        ' The procedure receives every parameter below by name. Adding or renaming one here must
        ' match the parameter list of GetDisplayMgsV2.
        Const STR_PROCEDURENAME As String = "GetDisplayMgsV2"

        Const STR_CRITICALERROR1 As String = "DISP100:"
        Const STR_CRITICALERROR2 As String = "DISP200:"

        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@CoreMeterId", SqlDbType.Int, ParameterDirection.Input, CoreMeterId)
            mobjDBConnector.AddParamToCollection(objParamNames, "@MeterFamilyID", SqlDbType.Int, ParameterDirection.Input, MeterFamilyID)
            ' The three byte values are Long and bound as BigInt, so their full 64-bit range
            ' passes through unchanged.
            mobjDBConnector.AddParamToCollection(objParamNames, "@SWBytes", SqlDbType.BigInt, ParameterDirection.Input, SWBytes)
            mobjDBConnector.AddParamToCollection(objParamNames, "@HWBytes", SqlDbType.BigInt, ParameterDirection.Input, HWBytes)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ErBytes", SqlDbType.BigInt, ParameterDirection.Input, ErBytes)
            mobjDBConnector.AddParamToCollection(objParamNames, "@RetrieveAll", SqlDbType.Bit, ParameterDirection.Input, RetrieveAll)
            ' RateSel is an Integer bound as SmallInt, which holds only -32768 to 32767, so larger
            ' or smaller values cannot be represented by this parameter type.
            mobjDBConnector.AddParamToCollection(objParamNames, "@RateSel", SqlDbType.SmallInt, ParameterDirection.Input, RateSel)

            'New Parameters for ERChannelXX
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel1", SqlDbType.Int, ParameterDirection.Input, intERCh1)
            ' The ten channel arguments are declared Long but bound as Int. Only values within the
            ' 32-bit Int range fit these parameters, even though the signature accepts wider ones.
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel2", SqlDbType.Int, ParameterDirection.Input, intERCh2)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel3", SqlDbType.Int, ParameterDirection.Input, intERCh3)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel4", SqlDbType.Int, ParameterDirection.Input, intERCh4)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel5", SqlDbType.Int, ParameterDirection.Input, intERCh5)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel6", SqlDbType.Int, ParameterDirection.Input, intERCh6)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel7", SqlDbType.Int, ParameterDirection.Input, intERCh7)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel8", SqlDbType.Int, ParameterDirection.Input, intERCh8)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel9", SqlDbType.Int, ParameterDirection.Input, intERCh9)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ERChannel10", SqlDbType.Int, ParameterDirection.Input, intERCh10)

            'Display version
            mobjDBConnector.AddParamToCollection(objParamNames, "@DisplayVersion", SqlDbType.Int, ParameterDirection.Input, intDisplay)

            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, dtrData)
            If eException Is Nothing Then
                Return dtrData
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return Nothing

            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            dtrData = Nothing
            eException = Nothing
            ' Clearing the connector here means the next method that checks for Nothing builds a
            ' new connector from the current ServerName, Database and credential properties.
            mobjDBConnector = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes one display text for an object name, identifier and language through UpdateLanguages.
    ''' It returns True or False as Object, with a LANG100 or LANG200 message in CurrentError on
    ''' failure.
    ''' </summary>
    Public Function UpdateLang(ByVal ObjectName As String, ByVal ID As String, ByVal LangID As Integer, ByVal DisTxt As String)
        Dim objParamNames As ArrayList
        Dim LangDataSet As New DataSet
        Dim LangTable As New DataTable
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "UpdateLanguages"

        Const STR_CRITICALERROR1 As String = "LANG100:"
        Const STR_CRITICALERROR2 As String = "LANG200:"

        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' Unlike the lookup methods, ObjectName and ID are passed here without lowercasing.
            mobjDBConnector.AddParamToCollection(objParamNames, "@objname", SqlDbType.NVarChar, ParameterDirection.Input, 100, ObjectName)
            ' All three text fields here are NVarChar, with size 100 for the object name, 50 for
            ' the identifier and 250 for the display text. The lookup methods below bind the same
            ' keys as VarChar.
            mobjDBConnector.AddParamToCollection(objParamNames, "@IdentifierID", SqlDbType.NVarChar, ParameterDirection.Input, 50, ID)
            mobjDBConnector.AddParamToCollection(objParamNames, "@Languagesid", SqlDbType.Int, ParameterDirection.Input, LangID)
            mobjDBConnector.AddParamToCollection(objParamNames, "@DisplayText", SqlDbType.NVarChar, ParameterDirection.Input, 250, DisTxt)

            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, LangDataSet)

            ' Success is reported as Boolean True inside an untyped return, so callers receive
            ' Object. The DataSet filled by the procedure is discarded.
            If eException Is Nothing Then
                Return True
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return False
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objParamNames = Nothing
            LangDataSet = Nothing
            LangTable = Nothing
            eException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes one log entry through the AddLogData procedure. It returns True or False as Object,
    ''' with a LOG100 or LOG200 message in CurrentError on failure.
    ''' </summary>
    Public Function AddLogData(ByVal ObjectName As String, ByVal LogText As String, ByVal LogType As Integer, ByVal UserName As String)

        Dim objParamNames As ArrayList
        Dim LangDataSet As New DataSet
        Dim LangTable As New DataTable
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "AddLogData"

        Const STR_CRITICALERROR1 As String = "LOG100:"
        Const STR_CRITICALERROR2 As String = "LOG200:"

        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            If mobjDBConnector Is Nothing Then initAmpyObject()


            ' ToLower throws NullReferenceException when ObjectName or UserName is Nothing. That
            ' ends in the LOG100 path and returns False. Names are stored lowercased, so "Main"
            ' and "main" log under the same object.
            mobjDBConnector.AddParamToCollection(objParamNames, "@ObjectName", SqlDbType.VarChar, ParameterDirection.Input, 50, ObjectName.ToLower)
            ' Only the object name and the user name are lowercased. The log text is sent as given
            ' with size 500, and the log type is sent as SmallInt, so a LogType outside -32768 to
            ' 32767 cannot be represented.
            mobjDBConnector.AddParamToCollection(objParamNames, "@LogText", SqlDbType.VarChar, ParameterDirection.Input, 500, LogText)
            mobjDBConnector.AddParamToCollection(objParamNames, "@LogType", SqlDbType.SmallInt, ParameterDirection.Input, LogType)
            mobjDBConnector.AddParamToCollection(objParamNames, "@UserName", SqlDbType.NVarChar, ParameterDirection.Input, 50, UserName.ToLower)

            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, LangDataSet)

            If eException Is Nothing Then
                Return True
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return False
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objParamNames = Nothing
            LangDataSet = Nothing
            LangTable = Nothing
            eException = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the DataSet of all text for one object in one locale, or Nothing with a LANG100 or
    ''' LANG200 message. Unlike the untyped methods above, the As DataSet clause gives callers a
    ''' typed result with no cast.
    ''' </summary>
    Public Function GetPageLanguageText(ByVal ObjectName As String, ByVal strCulture As String) As DataSet
        Dim objParamNames As ArrayList
        Dim LangDataSet As New DataSet
        Dim LangTable As New DataTable
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetPageLanguageText"

        ' UpdateLang shares this LANG100/LANG200 pair, while GetItemLanguageText and
        ' GetAttribItemLanguageText use LANG101/LANG201. The code alone therefore does not
        ' identify the method, and the procedure name in the message does.
        Const STR_CRITICALERROR1 As String = "LANG100:"
        Const STR_CRITICALERROR2 As String = "LANG200:"

        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' Object name and locale are lowercased before the lookup, so "frmMain" with "en-GB"
            ' is sent as "frmmain" and "en-gb". Both must be non-Nothing or the catch returns
            ' Nothing.
            mobjDBConnector.AddParamToCollection(objParamNames, "@ObjName", SqlDbType.VarChar, ParameterDirection.Input, 50, ObjectName.ToLower)
            mobjDBConnector.AddParamToCollection(objParamNames, "@Locale", SqlDbType.VarChar, ParameterDirection.Input, 10, strCulture.ToLower)

            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, LangDataSet)

            If eException Is Nothing Then
                Return LangDataSet
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return Nothing
            End If
        Catch Ex As Exception
            ' No colon separates name and message, so a thrown error here reads
            ' "LANG100:GetPageLanguageText<message>". A connector failure reads
            ' "LANG200:GetPageLanguageText:<message>".
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            LangDataSet = Nothing
            LangTable = Nothing
            eException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up the text for a single identifier within one object and locale. It returns the
    ''' DataSet, or Nothing with a LANG101 or LANG201 message.
    ''' </summary>
    Public Function GetItemLanguageText(ByVal ObjectName As String, ByVal strCulture As String, ByVal strIdentifierID As String) As DataSet
        Dim objParamNames As ArrayList
        Dim LangDataSet As New DataSet
        Dim LangTable As New DataTable
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetItemLanguageText"

        Const STR_CRITICALERROR1 As String = "LANG101:"
        Const STR_CRITICALERROR2 As String = "LANG201:"

        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' All three keys are lowercased here, including the identifier. This differs from
            ' UpdateLang, which stores ObjectName and ID as given.
            mobjDBConnector.AddParamToCollection(objParamNames, "@ObjName", SqlDbType.VarChar, ParameterDirection.Input, 100, ObjectName.ToLower)
            ' Here the object name is bound with size 100, while GetPageLanguageText and
            ' GetAttribItemLanguageText bind it with size 50. A Nothing argument for any of the
            ' three keys throws at its ToLower call, so the procedure never runs and the catch
            ' returns Nothing.
            mobjDBConnector.AddParamToCollection(objParamNames, "@Locale", SqlDbType.VarChar, ParameterDirection.Input, 10, strCulture.ToLower)
            mobjDBConnector.AddParamToCollection(objParamNames, "@IdentifierID", SqlDbType.VarChar, ParameterDirection.Input, 50, strIdentifierID.ToLower)
            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, LangDataSet)
            If eException Is Nothing Then
                Return LangDataSet
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return Nothing
            End If
        Catch Ex As Exception
            ' This catch puts a colon between the procedure name and the message, so a thrown
            ' error reads "LANG101:GetItemLanguageText:<message>". The catch blocks that join name
            ' and message directly do not do this.
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & ":" & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            LangDataSet = Nothing
            LangTable = Nothing
            eException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up translations by display text rather than by identifier. It returns the DataSet, or
    ''' Nothing with a LANG101 or LANG201 message.
    ''' </summary>
    Public Function GetAttribItemLanguageText(ByVal ObjectName As String, ByVal strCulture As String, ByVal DisplayText As String) As DataSet
        Dim objParamNames As ArrayList
        Dim LangDataSet As New DataSet
        Dim LangTable As New DataTable
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetAttribItemLanguageText"

        Const STR_CRITICALERROR1 As String = "LANG101:"
        Const STR_CRITICALERROR2 As String = "LANG201:"

        Try
            Dim strErrorCode As String = ""

            objParamNames = New ArrayList

            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' As in GetPageLanguageText, the object name is bound with size 50. Nothing for any of
            ' the three strings throws at ToLower before the procedure runs.
            mobjDBConnector.AddParamToCollection(objParamNames, "@ObjName", SqlDbType.VarChar, ParameterDirection.Input, 50, ObjectName.ToLower)
            mobjDBConnector.AddParamToCollection(objParamNames, "@Locale", SqlDbType.VarChar, ParameterDirection.Input, 10, strCulture.ToLower)
            ' The display text is lowercased as well, so a match against stored text depends on
            ' the procedure comparing in lowercase or case-insensitively.
            mobjDBConnector.AddParamToCollection(objParamNames, "@DisplayText", SqlDbType.VarChar, ParameterDirection.Input, 250, DisplayText.ToLower)
            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, LangDataSet)

            If eException Is Nothing Then
                Return LangDataSet
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Console.WriteLine(mstrCurrentError)
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & ":" & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            eException = Nothing
            LangDataSet = Nothing
            LangTable = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs ValidateUser for one username and returns whatever DataSet it fills, or Nothing on
    ''' failure. The method makes no decision about the user itself, so callers must inspect the
    ''' returned rows to learn the outcome.
    ''' </summary>
    Public Function ValidateUser(ByVal strUser As String) As DataSet
        Dim objParamNames As ArrayList
        Dim LangDataSet As DataSet
        Dim LangTable As DataTable

        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "ValidateUser"

        Const STR_CRITICALERROR1 As String = "USER100:"
        Const STR_CRITICALERROR2 As String = "USER200:"

        Try
            objParamNames = New ArrayList
            LangDataSet = New DataSet
            LangTable = New DataTable

            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' The username keeps its case and is bound as NVarChar with size 50. AddLogData, by
            ' contrast, lowercases the user name it sends.
            mobjDBConnector.AddParamToCollection(objParamNames, "@username", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUser)
            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, LangDataSet)

            ' Neither failure path in this method writes to the console. Only CurrentError carries
            ' the reason.
            If eException Is Nothing Then
                Return LangDataSet
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            ' This catch also joins name and message with a colon, giving
            ' "USER100:ValidateUser:<message>".
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & ":" & Ex.Message
            Return Nothing
        Finally
            objParamNames = Nothing
            LangDataSet = Nothing
            LangTable = Nothing
            eException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns category translations for one language as a DataSet, or Nothing with a CAT100 or
    ''' CAT200 message in CurrentError.
    ''' </summary>
    Public Function FetchCategoryTranslation(ByVal strLanguage As String) As DataSet
        Dim objParamNames As ArrayList
        Dim LangDataSet As DataSet
        Dim LangTable As DataTable
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "FetchCategoryTranslation"

        Const STR_CRITICALERROR1 As String = "CAT100:"
        Const STR_CRITICALERROR2 As String = "CAT200:"

        Try
            objParamNames = New ArrayList
            LangDataSet = New DataSet
            LangTable = New DataTable

            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' The locale is uppercased here, whereas the language text methods lowercase it. For
            ' example, "en" is sent as "EN".
            mobjDBConnector.AddParamToCollection(objParamNames, "@Locale", SqlDbType.VarChar, ParameterDirection.Input, 10, strLanguage.ToUpper)
            ' The procedure run here is GetCategoryLangTranslations, while error text uses
            ' STR_PROCEDURENAME.
            eException = mobjDBConnector.RunStoredProcedure("GetCategoryLangTranslations", objParamNames, LangDataSet)

            If eException Is Nothing Then
                Return LangDataSet
            Else
                ' Like most methods from here to the end of the class, this one does not write a
                ' failure returned by the connector to the console. That failure reaches the
                ' caller only through CurrentError, while the catch below does write.
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            LangDataSet = Nothing
            LangTable = Nothing
            eException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the translation of one attribute name in one language as a DataSet, or Nothing on
    ''' failure.
    ''' </summary>
    Public Function FetchAttributeTranslation(ByVal strLanguage As String, ByVal strAttribute As String) As DataSet
        Dim objParamNames As ArrayList
        Dim LangDataSet As DataSet
        Dim LangTable As DataTable
        Dim eException As Exception

        ' The constant here repeats FetchCategoryTranslation, so error text from this method reads
        ' "CAT200:FetchCategoryTranslation:<message>", with the same name and codes as the
        ' category lookup.
        Const STR_PROCEDURENAME As String = "FetchCategoryTranslation"

        Const STR_CRITICALERROR1 As String = "CAT100:"
        Const STR_CRITICALERROR2 As String = "CAT200:"

        Try
            objParamNames = New ArrayList
            LangDataSet = New DataSet
            LangTable = New DataTable

            If mobjDBConnector Is Nothing Then initAmpyObject()

            ' The locale is uppercased as in FetchCategoryTranslation but bound with size 2 rather
            ' than 10. The attribute name is sent with its case unchanged.
            mobjDBConnector.AddParamToCollection(objParamNames, "@Locale", SqlDbType.VarChar, ParameterDirection.Input, 2, strLanguage.ToUpper)
            mobjDBConnector.AddParamToCollection(objParamNames, "@Attribute", SqlDbType.VarChar, ParameterDirection.Input, 50, strAttribute)
            ' The procedure run here is GetAttributeTranslation, while error text uses
            ' STR_PROCEDURENAME.
            eException = mobjDBConnector.RunStoredProcedure("GetAttributeTranslation", objParamNames, LangDataSet)

            If eException Is Nothing Then
                Return LangDataSet
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            LangDataSet = Nothing
            LangTable = Nothing
            eException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the options for one user through the GetUserOptions procedure. It returns the DataSet,
    ''' or Nothing with a CAT code in CurrentError.
    ''' </summary>
    Public Function FetchUserOptions(ByVal strUser As String) As DataSet
        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "FetchUserOptions"

        Const STR_CRITICALERROR1 As String = "CAT100:"
        Const STR_CRITICALERROR2 As String = "CAT200:"

        Try

            objParamNames = New ArrayList

            objDataset = New DataSet

            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@Username", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUser)
            ' The procedure run is GetUserOptions, while error text names FetchUserOptions.
            eException = mobjDBConnector.RunStoredProcedure("GetUserOptions", objParamNames, objDataset)

            If eException Is Nothing Then
                Return objDataset
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            objDataset = Nothing
            eException = Nothing
        End Try

    End Function

    'Fetch form default values (Position)
    Public Function FetchFormValues(ByVal strUser As String) As DataSet
        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception
        Dim shtUsernameLength As Short
        Const STR_PROCEDURENAME As String = "FetchFormValues"

        Const STR_CRITICALERROR1 As String = "FRM100:"
        Const STR_CRITICALERROR2 As String = "FRM200:"

        Try

            objParamNames = New ArrayList
            objDataset = New DataSet

            ' strUser.Length throws when strUser is Nothing, so a Nothing username ends in the
            ' FRM100 path before the connector is even created. CShort also throws for a length
            ' above 32767.
            shtUsernameLength = CShort(strUser.Length)

            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@Username", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUser)
            ' The procedure run is GetFormValues, while error text names FetchFormValues.
            eException = mobjDBConnector.RunStoredProcedure("GetFormValues", objParamNames, objDataset)

            If eException Is Nothing Then
                Return objDataset
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            objDataset = Nothing
            eException = Nothing
        End Try

    End Function

    'Save form default values (Position)
    Public Function SaveFormValues(ByVal strUsername As String, ByVal intMainTop As Integer, ByVal intMainLeft As Integer, ByVal intIOTop As Integer, ByVal intIOLeft As Integer, _
                                   ByVal intObjectTop As Integer, ByVal intObjectLeft As Integer, ByVal strCbmPath As String, ByVal strMucPath As String, ByVal strRecentFiles As String) As Boolean

        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        ' FetchFormValues and SaveUserOptions share the FRM100/FRM200 codes, so the procedure name
        ' in the message identifies the call.
        Const STR_PROCEDURENAME As String = "SaveFormValues"

        Const STR_CRITICALERROR1 As String = "FRM100:"
        Const STR_CRITICALERROR2 As String = "FRM200:"

        Try
            objParamNames = New ArrayList
            objDataset = New DataSet


            ' ADD TO FORMS TABLE
            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@Username", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUsername)
            ' The six coordinates are passed as Int values just as given. Nothing here checks
            ' their range, so negative positions reach the procedure unchanged.
            mobjDBConnector.AddParamToCollection(objParamNames, "@MainTop", SqlDbType.Int, ParameterDirection.Input, intMainTop)
            mobjDBConnector.AddParamToCollection(objParamNames, "@MainLeft", SqlDbType.Int, ParameterDirection.Input, intMainLeft)
            mobjDBConnector.AddParamToCollection(objParamNames, "@IoTop", SqlDbType.Int, ParameterDirection.Input, intIOTop)
            mobjDBConnector.AddParamToCollection(objParamNames, "@IoLeft", SqlDbType.Int, ParameterDirection.Input, intIOLeft)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ObjectTop", SqlDbType.Int, ParameterDirection.Input, intObjectTop)
            mobjDBConnector.AddParamToCollection(objParamNames, "@ObjectLeft", SqlDbType.Int, ParameterDirection.Input, intObjectLeft)
            ' A Nothing path is replaced with an empty string before binding, so the procedure
            ' receives "" rather than a missing value for these three fields.
            If strCbmPath Is Nothing Then strCbmPath = ""
            mobjDBConnector.AddParamToCollection(objParamNames, "@CbmPath", SqlDbType.VarChar, ParameterDirection.Input, 255, strCbmPath)
            If strMucPath Is Nothing Then strMucPath = ""
            mobjDBConnector.AddParamToCollection(objParamNames, "@MucPath", SqlDbType.VarChar, ParameterDirection.Input, 255, strMucPath)
            If strRecentFiles Is Nothing Then strRecentFiles = ""
            mobjDBConnector.AddParamToCollection(objParamNames, "@RecentFiles", SqlDbType.VarChar, ParameterDirection.Input, 1024, strRecentFiles)

            ' The procedure actually run is UpdateFormValues, but error text names SaveFormValues.
            eException = mobjDBConnector.RunStoredProcedure("UpdateFormValues", objParamNames, objDataset)

            If eException Is Nothing Then
                ' The DataSet the procedure fills is discarded, and only success or failure comes
                ' back. A False result leaves the FRM200 or FRM100 text in CurrentError.
                Return True
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return False
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objParamNames = Nothing
            eException = Nothing
            objDataset = Nothing
        End Try
    End Function

    'Save User options to database
    Public Function SaveUserOptions(ByVal strUserName As String, ByVal blnAlwaysOnTop As Boolean, ByVal blnInfoTips As Boolean, ByVal shtInfoTipStyle As Short, _
                                    ByVal intInfoTipForeColour As Integer, ByVal intInfoTipBackColour As Integer, ByVal shtCommPort As Short, ByVal shtBaudRate As Short, _
                                    ByVal strFlagPassword As String, ByVal intSignOnDelay As Integer, ByVal blnUseTopLeftAnchoring As Boolean, ByVal strDateFormat As String, _
                                    ByVal strTimeFormat As String, ByVal blnStickyWindowPosition As Boolean) As Boolean

        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "SaveUserOptions"

        Const STR_CRITICALERROR1 As String = "FRM100:"
        Const STR_CRITICALERROR2 As String = "FRM200:"

        Try
            objParamNames = New ArrayList
            objDataset = New DataSet

            ' add settings to user options table


            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@Username", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUserName)
            mobjDBConnector.AddParamToCollection(objParamNames, "@AlwaysOnTop", SqlDbType.Bit, ParameterDirection.Input, blnAlwaysOnTop)
            mobjDBConnector.AddParamToCollection(objParamNames, "@InfoTips", SqlDbType.Bit, ParameterDirection.Input, blnInfoTips)
            ' shtInfoTipStyle is a Short, which matches the SmallInt binding, so its whole range
            ' fits.
            mobjDBConnector.AddParamToCollection(objParamNames, "@InfotipStyle", SqlDbType.SmallInt, ParameterDirection.Input, shtInfoTipStyle)
            ' The Integer colours widen to BigInt without loss. The Short port and baud values
            ' widen to Int in the same way.
            mobjDBConnector.AddParamToCollection(objParamNames, "@InfotipForeColour", SqlDbType.BigInt, ParameterDirection.Input, intInfoTipForeColour)
            mobjDBConnector.AddParamToCollection(objParamNames, "@InfotipBackColour", SqlDbType.BigInt, ParameterDirection.Input, intInfoTipBackColour)
            mobjDBConnector.AddParamToCollection(objParamNames, "@COMMPort", SqlDbType.Int, ParameterDirection.Input, shtCommPort)
            mobjDBConnector.AddParamToCollection(objParamNames, "@BaudRate", SqlDbType.Int, ParameterDirection.Input, shtBaudRate)
            ' The flag password text is bound as VarChar with size 8 and sent as given, with no
            ' change in this method.
            mobjDBConnector.AddParamToCollection(objParamNames, "@FlagPassword", SqlDbType.VarChar, ParameterDirection.Input, 8, strFlagPassword)
            mobjDBConnector.AddParamToCollection(objParamNames, "@SignONDelay", SqlDbType.Int, ParameterDirection.Input, intSignOnDelay)
            mobjDBConnector.AddParamToCollection(objParamNames, "@UseTopLeftAnchoring", SqlDbType.Bit, ParameterDirection.Input, blnUseTopLeftAnchoring)
            ' The date and time format strings are each bound as VarChar with size 15 and passed
            ' as given.
            mobjDBConnector.AddParamToCollection(objParamNames, "@DateFormat", SqlDbType.VarChar, ParameterDirection.Input, 15, strDateFormat)
            mobjDBConnector.AddParamToCollection(objParamNames, "@TimeFormat", SqlDbType.VarChar, ParameterDirection.Input, 15, strTimeFormat)
            mobjDBConnector.AddParamToCollection(objParamNames, "@StickyWindowPosition", SqlDbType.Bit, ParameterDirection.Input, blnStickyWindowPosition)

            ' The procedure run is UpdateUserOptions. Every option is sent on each call, so
            ' callers must pass the full current set, not just the changed ones.
            eException = mobjDBConnector.RunStoredProcedure("UpdateUserOptions", objParamNames, objDataset)

            If eException Is Nothing Then
                Return True
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return False
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objParamNames = Nothing
            objDataset = Nothing
            eException = Nothing
        End Try

    End Function

    'Fetch list of Userlevels and UserlevelsIDs
    Public Function FetchUserLevels(ByVal blnDeveloper As Boolean) As DataSet
        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "FetchUserLevels"

        Const STR_CRITICALERROR1 As String = "USER100:"
        Const STR_CRITICALERROR2 As String = "USER200:"

        Try

            objParamNames = New ArrayList

            objDataset = New DataSet

            If mobjDBConnector Is Nothing Then initAmpyObject()
            ' The developer flag goes in as a Bit. Any filtering it causes happens inside the
            ' procedure, and the rows come back as the procedure returns them.
            mobjDBConnector.AddParamToCollection(objParamNames, "@Developer", SqlDbType.Bit, ParameterDirection.Input, blnDeveloper)
            ' The procedure name is passed in lowercase. Error text uses FetchUserLevels.
            eException = mobjDBConnector.RunStoredProcedure("getuserlevels", objParamNames, objDataset)

            If eException Is Nothing Then
                Return objDataset
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            objDataset = Nothing
            eException = Nothing
        End Try
    End Function

    Public Function FetchLanguages() As DataSet
        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        ' Here the constant and the procedure run have the same name, GetLanguages, so error text
        ' names the procedure actually called, tagged with the USER codes.
        Const STR_PROCEDURENAME As String = "GetLanguages"

        Const STR_CRITICALERROR1 As String = "USER100:"
        Const STR_CRITICALERROR2 As String = "USER200:"

        Try


            objParamNames = New ArrayList

            objDataset = New DataSet

            If mobjDBConnector Is Nothing Then initAmpyObject()
            eException = mobjDBConnector.RunStoredProcedure("GetLanguages", objParamNames, objDataset)

            If eException Is Nothing Then
                Return objDataset
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            objDataset = Nothing
            eException = Nothing
        End Try
    End Function

    'Returns the language for the specified user.
    Public Function FetchUserLanguage(ByRef strUsername As String) As DataSet
        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetUserLanguage"

        Const STR_CRITICALERROR1 As String = "USER100:"
        Const STR_CRITICALERROR2 As String = "USER200:"

        Try

            objParamNames = New ArrayList
            objDataset = New DataSet
            If mobjDBConnector Is Nothing Then initAmpyObject()
            ' strUsername is declared ByRef but only read, so the caller's variable keeps its
            ' value.
            mobjDBConnector.AddParamToCollection(objParamNames, "@Username", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUsername)
            eException = mobjDBConnector.RunStoredProcedure("GetUserLanguage", objParamNames, objDataset)

            If eException Is Nothing Then
                Return objDataset
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            objDataset = Nothing
            eException = Nothing
        End Try
    End Function

    'Returns AccessLevels in relation to UserLevel ID
    Public Function FetchUserAccessLevels(ByVal intUserLevel As Integer, ByVal intAdmin As Integer) As DataSet
        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "FetchUserAccessLevels"

        Const STR_CRITICALERROR1 As String = "USER100:"
        Const STR_CRITICALERROR2 As String = "USER200:"

        Try

            objParamNames = New ArrayList
            objDataset = New DataSet
            If mobjDBConnector Is Nothing Then initAmpyObject()
            ' The sizes given here, 10 for the Int and 1 for the Bit, do not change the value
            ' sent, because size applies only to variable-length types such as strings.
            mobjDBConnector.AddParamToCollection(objParamNames, "@UserLevel", SqlDbType.Int, ParameterDirection.Input, 10, intUserLevel)
            ' intAdmin is an Integer but is bound as Bit, so callers pass it as 0 or 1 rather than
            ' as a Boolean.
            mobjDBConnector.AddParamToCollection(objParamNames, "@Admin", SqlDbType.Bit, ParameterDirection.Input, 1, intAdmin)
            ' The lowercase name getuseraccesslevels is the procedure that runs, while error text
            ' names FetchUserAccessLevels.
            eException = mobjDBConnector.RunStoredProcedure("getuseraccesslevels", objParamNames, objDataset)

            If eException Is Nothing Then
                Return objDataset
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            objDataset = Nothing
            eException = Nothing
        End Try
    End Function

    'Save users language
    Public Function SaveUserLanguage(ByRef strUsername As String, ByRef intLanguageID As Integer) As Boolean
        Dim objParamNames As ArrayList
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "UpdateUserLanguage"

        Const STR_CRITICALERROR1 As String = "USER100:"
        Const STR_CRITICALERROR2 As String = "USER200:"

        Try

            objParamNames = New ArrayList
            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@Username", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUsername)
            ' The language id is bound as Int with size 4, which matches the four bytes of an
            ' Integer.
            mobjDBConnector.AddParamToCollection(objParamNames, "@LanguagesID", SqlDbType.Int, ParameterDirection.Input, 4, intLanguageID)
            ' This overload takes no DataSet, so any rows the procedure returns are not read. The
            ' ByRef arguments are never assigned, so the caller's values are unchanged.
            eException = mobjDBConnector.RunStoredProcedure("UpdateUserLanguage", objParamNames) 'Execute UpdateUserLanguage stored procedure

            If eException Is Nothing Then
                ' On success the word "Updated" is the only console output. A failure returned by
                ' the connector writes nothing and leaves only CurrentError.
                Console.WriteLine("Updated")
                Return True
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return False
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objParamNames = Nothing
            eException = Nothing
        End Try
    End Function

    'Save new User (Administrator only)
    Public Function SaveUser(ByRef strUsername As String, ByRef strEncPassword As String, ByRef intLevel As Integer, ByVal intAccessLevel As Integer) As Boolean
        Dim objParamNames As ArrayList
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "SaveUser"

        Const STR_CRITICALERROR1 As String = "USER100:"
        Const STR_CRITICALERROR2 As String = "USER200:"

        Try

            objParamNames = New ArrayList
            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@Username", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUsername)
            ' Parameters are added in the order username, level, password, access level. SqlClient
            ' matches stored procedure parameters by name, so this order does not need to follow
            ' the procedure's own declaration order.
            mobjDBConnector.AddParamToCollection(objParamNames, "@UserlevelID", SqlDbType.Int, ParameterDirection.Input, intLevel)
            mobjDBConnector.AddParamToCollection(objParamNames, "@Password", SqlDbType.NVarChar, ParameterDirection.Input, 25, strEncPassword)
            ' intAccessLevel is an Integer bound as SmallInt, so values outside -32768 to 32767
            ' cannot be represented.
            mobjDBConnector.AddParamToCollection(objParamNames, "@UserAccessLevel", SqlDbType.SmallInt, ParameterDirection.Input, intAccessLevel)
            ' The procedure run is UpdateUsers. The password text is bound as NVarChar with size
            ' 25.
            eException = mobjDBConnector.RunStoredProcedure("UpdateUsers", objParamNames) 'Execute UpdateUsers stored procedure

            If eException Is Nothing Then
                Console.WriteLine("Created")
                Return True
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return False
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objParamNames = Nothing
            eException = Nothing
        End Try
    End Function

    'Delete exsisting User (Administrator only)
    Public Function DeleteUser(ByVal strUsername As String) As Boolean
        Dim objParamNames As ArrayList
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "DeleteUser"

        Const STR_CRITICALERROR1 As String = "USER100:"
        Const STR_CRITICALERROR2 As String = "USER200:"

        Try

            objParamNames = New ArrayList
            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@Username", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUsername)
            ' Success writes the username to the console.
            eException = mobjDBConnector.RunStoredProcedure("DeleteUser", objParamNames) 'Execute DeleteUser stored procedure

            If eException Is Nothing Then
                Console.WriteLine("Deleted " & strUsername)
                Return True
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return False
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objParamNames = Nothing
            eException = Nothing
        End Try
    End Function


    'Fetch list of application Users
    Public Function FetchUsers(ByVal blnDeveloper As Boolean) As DataSet
        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "FetchUsers"

        Const STR_CRITICALERROR1 As String = "USER100:"
        Const STR_CRITICALERROR2 As String = "USER200:"

        Try

            objParamNames = New ArrayList
            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@Developer", SqlDbType.Bit, ParameterDirection.Input, blnDeveloper)
            ' Here the DataSet is created after the parameter is added. Neither step reads the
            ' other, so the order has no effect on the result.
            objDataset = New DataSet
            ' The lowercase getusers is the procedure run, while error text names FetchUsers with
            ' the USER codes.
            eException = mobjDBConnector.RunStoredProcedure("getusers", objParamNames, objDataset)

            If eException Is Nothing Then
                Return objDataset
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            objDataset = Nothing
            eException = Nothing
        End Try
    End Function

    'Load the ConfigBytes value from the GetConfigBytesAddress table
    Public Function GetConfigBytesAddress(ByVal strSignOn As String, ByRef strHWBytesAddress As String, ByRef strSWBytesAddress As String) As Boolean
        ' Reads the HW and SW byte addresses for one sign-on into the two ByRef strings. True
        ' means a first row was found and both strings were set. False means no row, a connector
        ' failure or an exception, and CurrentError shows which.
        Dim objParamNames As ArrayList
        Dim drData As DataRow
        Dim dsData As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetConfigBytesAddress"

        Const STR_CRITICALERROR1 As String = "CONFIG100:"
        Const STR_CRITICALERROR2 As String = "CONFIG200:"

        Try

            objParamNames = New ArrayList
            dsData = New DataSet

            ' The sign-on is bound as VarChar with size 25. The same binding is used by the other
            ' sign-on lookups below.
            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@SignOn", SqlDbType.VarChar, ParameterDirection.Input, 25, strSignOn) 'Input strSignOn
            eException = mobjDBConnector.RunStoredProcedure("GetConfigBytesAddress", objParamNames, dsData) 'Execute GetConfigBytesAddress stored procedure:

            If eException Is Nothing Then
                ' If the procedure returns no table, Tables(0) throws here, and the catch reports
                ' CONFIG100 instead of the CONFIG200 "no rows" case.
                Console.WriteLine("rows " & dsData.Tables(0).Rows.Count)
                ' Rows.Count is converted implicitly to Boolean, so any non-zero count is True.
                ' Only the first row is read and extra rows are ignored. With zero rows the ByRef
                ' outputs keep whatever the caller passed in.
                If dsData.Tables(0).Rows.Count Then
                    drData = dsData.Tables(0).Rows.Item(0)
                    ' The column names contain spaces and must match the result set exactly.
                    ' DBNull.ToString gives an empty string, so a null address comes back as ""
                    ' rather than failing.
                    strHWBytesAddress = drData("HW Bytes Address").ToString
                    strSWBytesAddress = drData("SW Bytes Address").ToString
                Else
                    ' No message follows the colon here, so the no-row case reads exactly
                    ' "CONFIG200:GetConfigBytesAddress:". That sets it apart from a connector
                    ' failure, which adds text after the colon.
                    mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":"
                    Return False
                End If
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return False
            End If
            ' Reached only when a row was found and both addresses were assigned.
            Return True
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objParamNames = Nothing
            dsData = Nothing
            drData = Nothing
            eException = Nothing
        End Try
    End Function

    'Load the ConfigBytes Information from DB. Output: both ConfigBytes address, meter type, byte lengths
    Public Function GetConfigBytesAddressInfo(ByVal strSignOn As String, ByRef strHWBytesAddress As String, ByRef strSWBytesAddress As String, ByRef blnRLCMeter As Boolean, ByRef intHWByteLen As Integer, ByRef intSWByteLen As Integer) As Boolean
        ' Returns the RLCMeterType flag and the two byte lengths along with the values
        ' GetConfigBytesAddress returns. All of them come from the first row into ByRef arguments,
        ' and the Boolean result says whether that succeeded.
        Dim objParamNames As ArrayList
        Dim drData As DataRow
        Dim dsData As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetConfigBytesAddressInfo"

        Const STR_CRITICALERROR1 As String = "CONFIG100:"
        Const STR_CRITICALERROR2 As String = "CONFIG200:"

        Try
            objParamNames = New ArrayList
            dsData = New DataSet

            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@SignOn", SqlDbType.VarChar, ParameterDirection.Input, 25, strSignOn) 'Input strSignOn
            eException = mobjDBConnector.RunStoredProcedure("GetConfigBytesAddressInfo", objParamNames, dsData) 'Execute GetConfigBytesAddressInfo stored procedure:

            If eException Is Nothing Then
                Console.WriteLine("rows " & dsData.Tables(0).Rows.Count)
                ' As in GetConfigBytesAddress, Rows.Count is used directly as a Boolean, so one or
                ' more rows take this branch and only the first row is read.
                If dsData.Tables(0).Rows.Count Then
                    drData = dsData.Tables(0).Rows.Item(0)
                    strHWBytesAddress = drData("HW Bytes Address").ToString
                    strSWBytesAddress = drData("SW Bytes Address").ToString
                    ' These casts throw InvalidCastException on a DBNull column, and the catch
                    ' returns False. Any ByRef outputs assigned above the failing cast have
                    ' already been changed by then.
                    blnRLCMeter = CType(drData("RLCMeterType"), Boolean)
                    intHWByteLen = CType(drData("HWByteLen"), Integer)
                    intSWByteLen = CType(drData("SWByteLen"), Integer)
                Else
                    ' This message has a comma-separated form, unlike the others. For a sign-on of
                    ' "X1" CurrentError reads "msgUnknownSignOn,Unknown SignOn,X1 : CONFIG200:
                    ' GetConfigBytesAddressInfo". Anything that splits CurrentError on commas
                    ' depends on this layout.
                    mstrCurrentError = "msgUnknownSignOn,Unknown SignOn," & strSignOn & " : " & STR_CRITICALERROR2 & " " & STR_PROCEDURENAME
                    Return False
                End If
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return False
            End If
            ' Reached only after all five ByRef outputs were assigned from the first row.
            Return True
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objParamNames = Nothing
            dsData = Nothing
            drData = Nothing
            eException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the hardware variants for a sign-on and a hardware byte string as a DataSet, or
    ''' Nothing with a CONFIG code in CurrentError.
    ''' </summary>
    Public Function MeterOptionsGetMeterHWVariants(ByVal strSignOn As String, ByVal strBytes As String) As DataSet
        Dim objParamNames As ArrayList
        Dim dsData As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "MeterOptionsGetMeterHWVariantsBytes"

        Const STR_CRITICALERROR1 As String = "CONFIG100:"
        Const STR_CRITICALERROR2 As String = "CONFIG200:"

        Try
            objParamNames = New ArrayList
            dsData = New DataSet


            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@SignOn", SqlDbType.VarChar, ParameterDirection.Input, 25, strSignOn)
            ' The byte string is bound as VarChar with size 20 under @FRAMHWBytes. The SW variant
            ' below binds the same shape under @FRAMSWBytes.
            mobjDBConnector.AddParamToCollection(objParamNames, "@FRAMHWBytes", SqlDbType.VarChar, ParameterDirection.Input, 20, strBytes)
            ' STR_PROCEDURENAME is both the procedure run and the name in error text.
            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, dsData)


            If eException Is Nothing Then
                Return dsData
            Else
                ' Here the full exception, including its stack trace, goes to the console. The SW
                ' variant below writes nothing on this path.
                Console.WriteLine(eException.ToString)
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            objParamNames = Nothing
            dsData = Nothing
            eException = Nothing
        End Try
    End Function

    Public Function MeterOptionsGetMeterSWVariants(ByVal strSignOn As String, ByVal strBytes As String) As DataSet
        Dim objParamNames As ArrayList
        Dim dsData As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "MeterOptionsGetMeterSWVariantsBytes"

        Const STR_CRITICALERROR1 As String = "CONFIG100:"
        Const STR_CRITICALERROR2 As String = "CONFIG200:"

        Try
            objParamNames = New ArrayList
            dsData = New DataSet


            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@SignOn", SqlDbType.VarChar, ParameterDirection.Input, 25, strSignOn)
            mobjDBConnector.AddParamToCollection(objParamNames, "@FRAMSWBytes", SqlDbType.VarChar, ParameterDirection.Input, 20, strBytes)
            eException = mobjDBConnector.RunStoredProcedure(STR_PROCEDURENAME, objParamNames, dsData)


            If eException Is Nothing Then
                Return dsData
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            dsData = Nothing
            objParamNames = Nothing
            eException = Nothing
        End Try
    End Function



    ''' <summary>
    ''' Builds seven inputs for the GetAttributes procedure and reshapes four of them first. The
    ''' hardware byte is cut to two characters, the software bytes are parsed as hex, and the two
    ''' Booleans become numbers.
    ''' </summary>
    Public Function GetAttributes(ByVal intMeterId As Integer, ByVal intMeterFamilyID As Integer, ByVal strHWByte As String, ByVal strSWBytes As String, ByVal blnConfigMode As Boolean, ByVal blnLGMeterType As Boolean, ByVal strHWFRAMByte As String) As DataSet
        Dim objParamNames As ArrayList
        Dim dsData As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetAttributes"

        Const STR_CRITICALERROR1 As String = "CONFIG100:"
        Const STR_CRITICALERROR2 As String = "CONFIG200:"

        Try
            dsData = New DataSet
            objParamNames = New ArrayList


            ' The With block reads mobjDBConnector once.
            If mobjDBConnector Is Nothing Then initAmpyObject()
            With mobjDBConnector
                .AddParamToCollection(objParamNames, "@CoreMeterId", SqlDbType.Int, ParameterDirection.Input, intMeterId)
                .AddParamToCollection(objParamNames, "@MeterFamilyID", SqlDbType.Int, ParameterDirection.Input, intMeterFamilyID)
                ' Substring(1, 2) skips the first character and takes the next two, so "A1B2" is
                ' sent as "1B". A Nothing value or one shorter than three characters throws, which
                ' ends in the CONFIG100 path and returns Nothing.
                .AddParamToCollection(objParamNames, "@HWByte", SqlDbType.VarChar, ParameterDirection.Input, 4, strHWByte.Substring(1, 2))
                ' The "&H" prefix makes CInt read strSWBytes as hexadecimal, so "1F" is sent as 31
                ' and "FF" as 255. An empty or non-hex string throws InvalidCastException, which
                ' is caught and returns Nothing.
                .AddParamToCollection(objParamNames, "@SWBytes", SqlDbType.Int, ParameterDirection.Input, CInt("&H" & strSWBytes))

                ' The procedure takes numbers, not booleans. Config mode is sent as 1 or 0, and
                ' @MeterBrand as 2 when blnLGMeterType is True, otherwise 1.
                If blnConfigMode Then
                    .AddParamToCollection(objParamNames, "@Config", SqlDbType.SmallInt, ParameterDirection.Input, 1)
                Else
                    .AddParamToCollection(objParamNames, "@Config", SqlDbType.SmallInt, ParameterDirection.Input, 0)
                End If

                If blnLGMeterType Then
                    .AddParamToCollection(objParamNames, "@MeterBrand", SqlDbType.SmallInt, ParameterDirection.Input, 2)
                Else
                    .AddParamToCollection(objParamNames, "@MeterBrand", SqlDbType.SmallInt, ParameterDirection.Input, 1)
                End If

                ' The FRAM byte string is sent whole, unlike strHWByte above, which is cut to two
                ' characters.
                .AddParamToCollection(objParamNames, "@HWFRAMBytes", SqlDbType.NVarChar, ParameterDirection.Input, 20, strHWFRAMByte)

                ' The literal name here equals STR_PROCEDURENAME, so error text names the
                ' procedure actually run.
                eException = .RunStoredProcedure("GetAttributes", objParamNames, dsData) 'Execute GetAttributes stored procedure:
            End With

            If eException Is Nothing Then
                Return dsData
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            dsData = Nothing
            objParamNames = Nothing
            eException = Nothing
        End Try
    End Function

    'Load the misc attributes for a core HW option and meter family
    Public Function GetMiscAttributes(ByVal intCoreHWOptionId As Integer, ByVal intMeterFamilyID As Integer) As DataSet
        Dim objParamNames As ArrayList
        Dim dsData As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetMiscAttributes"

        Const STR_CRITICALERROR1 As String = "CONFIG100:"
        Const STR_CRITICALERROR2 As String = "CONFIG200:"

        Try

            objParamNames = New ArrayList
            dsData = New DataSet

            If mobjDBConnector Is Nothing Then initAmpyObject()
            ' Both ids go in as Int without conversion, so this method only binds them and runs
            ' GetMiscAttributes, returning the DataSet as filled.
            mobjDBConnector.AddParamToCollection(objParamNames, "@CoreHWOptionId", SqlDbType.Int, ParameterDirection.Input, intCoreHWOptionId) 'Input intCoreHWOptionId
            mobjDBConnector.AddParamToCollection(objParamNames, "@MeterFamilyID", SqlDbType.Int, ParameterDirection.Input, intMeterFamilyID) 'Input intMeterFamilyID

            eException = mobjDBConnector.RunStoredProcedure("GetMiscAttributes", objParamNames, dsData)

            If eException Is Nothing Then
                Return dsData
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing
        Finally
            eException = Nothing
            objParamNames = Nothing
            dsData = Nothing
        End Try
    End Function

    'Load the misc options for a core HW option
    Public Function GetMiscOptions(ByVal intCoreHWOptionId As Integer) As DataSet
        Dim objParamNames As ArrayList
        Dim dsData As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "GetMiscOptions"

        Const STR_CRITICALERROR1 As String = "CONFIG100:"
        Const STR_CRITICALERROR2 As String = "CONFIG200:"

        Try

            objParamNames = New ArrayList
            dsData = New DataSet

            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@CoreHWOptionId", SqlDbType.Int, ParameterDirection.Input, intCoreHWOptionId) 'Input intCoreHWOptionId

            ' Runs GetMiscOptions for the single option id and returns the DataSet as the
            ' procedure fills it, or Nothing with a CONFIG code.
            eException = mobjDBConnector.RunStoredProcedure("GetMiscOptions", objParamNames, dsData)

            If eException Is Nothing Then
                Return dsData
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return Nothing

        Finally
            dsData = Nothing
            objParamNames = Nothing
            eException = Nothing
        End Try
    End Function

    'Fetch the login log
    Public Function FetchLogginLog() As DataSet
        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        ' Error text names FetchLogginLog with the LOG codes, while the procedure run is
        ' GetLoginLog.
        Const STR_PROCEDURENAME As String = "FetchLogginLog"

        Const STR_CRITICALERROR1 As String = "LOG100:"
        Const STR_CRITICALERROR2 As String = "LOG200:"

        Try

            objParamNames = New ArrayList
            objDataset = New DataSet
            ' No parameters are added. An empty ArrayList is passed to keep the overload that
            ' fills a DataSet.
            If mobjDBConnector Is Nothing Then initAmpyObject()
            eException = mobjDBConnector.RunStoredProcedure("GetLoginLog", objParamNames, objDataset)

            If eException Is Nothing Then
                Return objDataset
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return Nothing
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            ' The catch writes the message twice, the second time prefixed with "GetLogginLog".
            Console.WriteLine("GetLogginLog " & Ex.Message.ToString)
            Return Nothing
        Finally
            objDataset = Nothing
            objParamNames = Nothing
            eException = Nothing

        End Try
    End Function

    'Adds current time to Logging table
    Public Function AddLoginLog(ByVal strUser As String) As Boolean
        Dim ndate As Date
        Dim objParamNames As ArrayList
        Dim objDataset As DataSet
        Dim eException As Exception

        Const STR_PROCEDURENAME As String = "AddLoginLog"

        Const STR_CRITICALERROR1 As String = "LOG100:"
        Const STR_CRITICALERROR2 As String = "LOG200:"

        Try
            ' The time comes from this machine's local clock, not the database server. Logins from
            ' machines in different time zones are stored in their own local times.
            ndate = My.Computer.Clock.LocalTime

            objParamNames = New ArrayList
            objDataset = New DataSet


            If mobjDBConnector Is Nothing Then initAmpyObject()
            mobjDBConnector.AddParamToCollection(objParamNames, "@UserName", SqlDbType.NVarChar, ParameterDirection.Input, 50, strUser)
            ' The Date is bound as DateTime, so the value sent is rounded to the SQL Server
            ' datetime precision of about three milliseconds.
            mobjDBConnector.AddParamToCollection(objParamNames, "@logintime", SqlDbType.DateTime, ParameterDirection.Input, ndate)

            ' The procedure run is UpdateLoginLog, while error text names AddLoginLog.
            eException = mobjDBConnector.RunStoredProcedure("UpdateLoginLog", objParamNames, objDataset)

            If eException Is Nothing Then
                ' The DataSet filled by UpdateLoginLog is discarded, and only True or False is
                ' returned.
                Return True
            Else
                mstrCurrentError = STR_CRITICALERROR2 & STR_PROCEDURENAME & ":" & eException.Message
                Return False
            End If
        Catch Ex As Exception
            mstrCurrentError = STR_CRITICALERROR1 & STR_PROCEDURENAME & Ex.Message
            Console.WriteLine(mstrCurrentError)
            Return False
        Finally
            objDataset = Nothing
            objParamNames = Nothing
            eException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The connector copies the four connection properties only at the moment it is created.
    ''' Changing ServerName, Database, DatabaseUsername or DatabasePassword later has no effect
    ''' until mobjDBConnector is Nothing again and this runs.
    ''' </summary>
    Private Sub initAmpyObject()

        ' This runs lazily from methods that find mobjDBConnector is Nothing.
        mobjDBConnector = New clsConnection

        ' Whatever the four properties hold now is copied, including Nothing, because no check
        ' here requires them to be set. Callers must assign them before the first database call.
        mobjDBConnector.ServerName = mstrServername
        mobjDBConnector.DatabaseName = mstrDatabase
        mobjDBConnector.Username = mstrUsername
        mobjDBConnector.Password = mstrPassword
        ' Pooling lets the repeated creation of connectors, after GetDisplaysMsgs clears the
        ' field, reuse open connections rather than opening new ones each time.
        mobjDBConnector.ConnectionPooling = True
        ' Methods that return a SqlDataReader, such as GetLegendPresets and GetCrossReference,
        ' hand back the reader itself. The "Allow datareader" note ties this setting to keeping
        ' the connection open for that reader.
        mobjDBConnector.RemainConnected = True 'Allow datareader.

    End Sub

End Class

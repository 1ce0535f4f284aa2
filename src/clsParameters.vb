' Holds the job's settings, which Loadparameters reads from parameters.cfg in the executable's
' folder. The file is read by position: each line is taken in a fixed order, and only the text
' after "=" is kept, so the key names are never checked. Timer values in the file are in minutes
' and are stored in milliseconds. Any read or conversion error makes Loadparameters return False,
' with the message in Meldung.
Imports System.IO
Public Class ClsParameters

    ''' <summary>
    ''' Kept as a field so the Catch block in Loadparameters can close a reader it opened before
    ''' failing.
    ''' </summary>
    Private oread As System.IO.StreamReader

    Private m_applicationid As String
    Private m_Inputverzeichnis As String
    Private m_MailadresseOK As String
    Private m_MailadresseNOK As String
    Private m_meldung As String
    Private m_temppfad As String
    Private m_mailserver As String
    Private m_mailabsender As String
    Private m_journaltimer_time As Integer = 60 * 60 * 1000  'Millisekunden
    Private m_deleteoriginalfiles As Integer = 0

    'gsf
    Private m_gsf_ConfigPath As String
    Private m_gsf_TimerInterval As Integer = 0
    Private m_gsf_ConfigDateiendung As String


    Public Property ApplicationID() As String
        Get
            Return m_applicationid
        End Get
        Set(value As String)
            m_applicationid = value
        End Set
    End Property


    Public Property Inputverzeichnis() As String
        Get
            Return m_Inputverzeichnis
        End Get
        Set(ByVal Value As String)
            m_Inputverzeichnis = Value
        End Set
    End Property

    Public Property MailAdresseOK() As String
        Get
            Return m_MailadresseOK
        End Get
        Set(ByVal Value As String)
            m_MailadresseOK = Value
        End Set
    End Property

    Public Property MailAdresseNOK() As String
        Get
            Return m_MailadresseNOK
        End Get
        Set(ByVal Value As String)
            m_MailadresseNOK = Value
        End Set
    End Property

    Public Property Meldung() As String
        Get
            Return m_meldung
        End Get
        Set(ByVal Value As String)
            m_meldung = Value
        End Set
    End Property

    Public Property TempPfad() As String
        Get
            Return m_temppfad
        End Get
        Set(ByVal Value As String)
            m_temppfad = Value
        End Set
    End Property


    Public Property Mailserver() As String
        Get
            Return m_mailserver
        End Get
        Set(ByVal Value As String)
            m_mailserver = Value
        End Set
    End Property

    Public Property Mailabsender() As String
        Get
            Return m_mailabsender
        End Get
        Set(ByVal Value As String)
            m_mailabsender = Value
        End Set
    End Property

    Public Property JournalTimer_Time() As Integer
        Get
            Return m_journaltimer_time
        End Get
        Set(ByVal Value As Integer)
            m_journaltimer_time = Value
        End Set
    End Property

    Public Property DeleteOriginalfiles() As Integer
        Get
            Return m_deleteoriginalfiles
        End Get
        Set(ByVal Value As Integer)
            m_deleteoriginalfiles = Value
        End Set
    End Property


    '********************parameters gsf

    Public Property Prop_gsf_ConfigPath() As String
        Get
            Return m_gsf_ConfigPath
        End Get
        Set(ByVal Value As String)
            m_gsf_ConfigPath = Value
        End Set
    End Property

    Public Property Prop_gsf_TimerInterval() As Integer
        Get
            Return m_gsf_TimerInterval
        End Get
        Set(ByVal Value As Integer)
            m_gsf_TimerInterval = Value
        End Set
    End Property

    Public Property Prop_gsf_ConfigDateiendung() As String
        Get
            Return m_gsf_ConfigDateiendung
        End Get
        Set(ByVal Value As String)
            m_gsf_ConfigDateiendung = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns True only if every one of the twelve lines was read and converted. On False, the
    ''' properties set before the failing line keep their new values.
    ''' </summary>
    Function Loadparameters() As Boolean

        Try

            oread = File.OpenText(DivFnkt.ApplicationPath & "parameters.cfg")
            '1.  applicationid
            ApplicationID = ParamValue(oread.ReadLine)
            '2. Inputverzeichnis
            Inputverzeichnis = ParamValue(oread.ReadLine)
            ' Guarantees a trailing backslash so that file names can be appended directly, for
            ' example C:\in becomes C:\in\.
            If Right(Inputverzeichnis, 1) <> "\" Then
                Inputverzeichnis = Inputverzeichnis & "\"
            End If
            '3. Temppfad / Backupdir
            TempPfad = ParamValue(oread.ReadLine)
            '4. JournalTimer_Time
            JournalTimer_Time = CInt(CDbl(ParamValue(oread.ReadLine)) * 60 * 1000)
            '5. Mailabsender
            Mailabsender = ParamValue(oread.ReadLine)
            '6. Mailserver
            Mailserver = ParamValue(oread.ReadLine)
            '7. Deleteoriginal
            DeleteOriginalfiles = CInt(ParamValue(oread.ReadLine))
            '8. Mailadresse ok
            MailAdresseOK = ParamValue(oread.ReadLine)
            '9. Mailadresse nok
            MailAdresseNOK = ParamValue(oread.ReadLine)
            '.  gsf_ConfigPath
            Prop_gsf_ConfigPath = ParamValue(oread.ReadLine)
            '.  gsf_TimerInterval
            Prop_gsf_TimerInterval = CInt(CDbl(ParamValue(oread.ReadLine)) * 60 * 1000)
            '.  gsf_ConfigDateiendung
            Prop_gsf_ConfigDateiendung = ParamValue(oread.ReadLine)

            oread.Close()

            Meldung = "Parameter auslesen i.O."

            Return True

        Catch ex As Exception
            Meldung = ex.Message
            ' The reader may still be Nothing if opening the file itself failed.
            If oread IsNot Nothing Then oread.Close()
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns the text between the first and the second "=". For "Mailserver=smtp" it returns
    ''' "smtp", and any text after a second "=" is dropped. A missing line, or one without "=",
    ''' gives no second element, so the index throws and Loadparameters returns False.
    ''' </summary>
    Private Function ParamValue(ByVal sinput As String) As String

        Dim arrInparams() As String
        arrInparams = Split(sinput, "=")
        Return arrInparams(1)

    End Function
End Class

' Runs hidden as a scheduler that starts EacRecorder.exe from the program folder at set times. On
' load it reads the Actif flag from EacRecorder.ini. When the flag is set, ReadStuff copies the
' general settings and up to six time slots per weekday into fields, and the LoopAll timer starts;
' otherwise the WaitStop timer ends the program. Each LoopAll tick compares the clock with the
' cached slots, either per weekday (CheckSemaine) or using only the Monday slots on every day
' (CheckJours), and the NoCheckAgain timer limits each match to one launch. A watcher on the
' program folder rereads the INI, so clearing Actif exits and setting Restart reloads the slots,
' while service status goes to state.my.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Public Class Form1

#Region "Variables"
    ''' <summary>
    ''' The seven day fields hold the numeric value of DayOfWeek as a string, assigned in Form1_Load
    ''' with Sunday as "0" and Monday as "1". CheckNowSemaine compares them with the current day
    ''' converted to a string, so they must stay numeric text and not day names.
    ''' </summary>
    Public lundi As String
    Public mardi As String
    Public mercredi As String
    Public jeudi As String
    Public vendredi As String
    Public samedi As String
    Public dimanche As String
    ''' <summary>
    ''' Filled from GENERAL/DossierSys by ReadStuff.
    ''' </summary>
    Public DossierSys As String
    ''' <summary>
    ''' Filled from GENERAL/ModeSemaine. LoopAll_Tick calls CheckJours when it is 0 and CheckSemaine
    ''' for any other value.
    ''' </summary>
    Public Mode As Integer
    ''' <summary>
    ''' Cached copy of GENERAL/Actif. It changes only when ReadStuff runs, so editing the INI
    ''' affects LoopAll_Tick only after a restart reload. FileSystemWatch_Changed rereads the flag
    ''' from disk instead of using this field.
    ''' </summary>
    Public Actif As Integer
    ''' <summary>
    ''' Each weekday has six slots, and each slot is a group of three fields. ACTIVE must equal 1
    ''' for the slot to be checked, and HEURE and MINUTES are compared with the clock's hour and
    ''' minute. All of them are filled by ReadStuff from sections named like "LUNDI-PLAGE1".
    ''' </summary>
    Public LUNDIPLAGE1ACTIVE As Integer
    Public LUNDIPLAGE1HEURE As Integer
    Public LUNDIPLAGE1MINUTES As Integer
    Public LUNDIPLAGE2ACTIVE As Integer
    Public LUNDIPLAGE2HEURE As Integer
    Public LUNDIPLAGE2MINUTES As Integer
    Public LUNDIPLAGE3ACTIVE As Integer
    Public LUNDIPLAGE3HEURE As Integer
    Public LUNDIPLAGE3MINUTES As Integer
    Public LUNDIPLAGE4ACTIVE As Integer
    Public LUNDIPLAGE4HEURE As Integer
    Public LUNDIPLAGE4MINUTES As Integer
    Public LUNDIPLAGE5ACTIVE As Integer
    Public LUNDIPLAGE5HEURE As Integer
    Public LUNDIPLAGE5MINUTES As Integer
    Public LUNDIPLAGE6ACTIVE As Integer
    Public LUNDIPLAGE6HEURE As Integer
    Public LUNDIPLAGE6MINUTES As Integer
    Public MARDIPLAGE1ACTIVE As Integer
    Public MARDIPLAGE1HEURE As Integer
    Public MARDIPLAGE1MINUTES As Integer
    Public MARDIPLAGE2ACTIVE As Integer
    Public MARDIPLAGE2HEURE As Integer
    Public MARDIPLAGE2MINUTES As Integer
    Public MARDIPLAGE3ACTIVE As Integer
    Public MARDIPLAGE3HEURE As Integer
    Public MARDIPLAGE3MINUTES As Integer
    Public MARDIPLAGE4ACTIVE As Integer
    Public MARDIPLAGE4HEURE As Integer
    Public MARDIPLAGE4MINUTES As Integer
    Public MARDIPLAGE5ACTIVE As Integer
    Public MARDIPLAGE5HEURE As Integer
    Public MARDIPLAGE5MINUTES As Integer
    Public MARDIPLAGE6ACTIVE As Integer
    Public MARDIPLAGE6HEURE As Integer
    Public MARDIPLAGE6MINUTES As Integer
    Public MERCREDIPLAGE1ACTIVE As Integer
    Public MERCREDIPLAGE1HEURE As Integer
    Public MERCREDIPLAGE1MINUTES As Integer
    Public MERCREDIPLAGE2ACTIVE As Integer
    Public MERCREDIPLAGE2HEURE As Integer
    Public MERCREDIPLAGE2MINUTES As Integer
    Public MERCREDIPLAGE3ACTIVE As Integer
    Public MERCREDIPLAGE3HEURE As Integer
    Public MERCREDIPLAGE3MINUTES As Integer
    Public MERCREDIPLAGE4ACTIVE As Integer
    Public MERCREDIPLAGE4HEURE As Integer
    Public MERCREDIPLAGE4MINUTES As Integer
    Public MERCREDIPLAGE5ACTIVE As Integer
    Public MERCREDIPLAGE5HEURE As Integer
    Public MERCREDIPLAGE5MINUTES As Integer
    Public MERCREDIPLAGE6ACTIVE As Integer
    Public MERCREDIPLAGE6HEURE As Integer
    Public MERCREDIPLAGE6MINUTES As Integer
    Public JEUDIPLAGE1ACTIVE As Integer
    Public JEUDIPLAGE1HEURE As Integer
    Public JEUDIPLAGE1MINUTES As Integer
    Public JEUDIPLAGE2ACTIVE As Integer
    Public JEUDIPLAGE2HEURE As Integer
    Public JEUDIPLAGE2MINUTES As Integer
    Public JEUDIPLAGE3ACTIVE As Integer
    Public JEUDIPLAGE3HEURE As Integer
    Public JEUDIPLAGE3MINUTES As Integer
    Public JEUDIPLAGE4ACTIVE As Integer
    Public JEUDIPLAGE4HEURE As Integer
    Public JEUDIPLAGE4MINUTES As Integer
    Public JEUDIPLAGE5ACTIVE As Integer
    Public JEUDIPLAGE5HEURE As Integer
    Public JEUDIPLAGE5MINUTES As Integer
    Public JEUDIPLAGE6ACTIVE As Integer
    Public JEUDIPLAGE6HEURE As Integer
    Public JEUDIPLAGE6MINUTES As Integer
    Public VENDREDIPLAGE1ACTIVE As Integer
    Public VENDREDIPLAGE1HEURE As Integer
    Public VENDREDIPLAGE1MINUTES As Integer
    Public VENDREDIPLAGE2ACTIVE As Integer
    Public VENDREDIPLAGE2HEURE As Integer
    Public VENDREDIPLAGE2MINUTES As Integer
    Public VENDREDIPLAGE3ACTIVE As Integer
    Public VENDREDIPLAGE3HEURE As Integer
    Public VENDREDIPLAGE3MINUTES As Integer
    Public VENDREDIPLAGE4ACTIVE As Integer
    Public VENDREDIPLAGE4HEURE As Integer
    Public VENDREDIPLAGE4MINUTES As Integer
    Public VENDREDIPLAGE5ACTIVE As Integer
    Public VENDREDIPLAGE5HEURE As Integer
    Public VENDREDIPLAGE5MINUTES As Integer
    Public VENDREDIPLAGE6ACTIVE As Integer
    Public VENDREDIPLAGE6HEURE As Integer
    Public VENDREDIPLAGE6MINUTES As Integer
    Public SAMEDIPLAGE1ACTIVE As Integer
    Public SAMEDIPLAGE1HEURE As Integer
    Public SAMEDIPLAGE1MINUTES As Integer
    Public SAMEDIPLAGE2ACTIVE As Integer
    Public SAMEDIPLAGE2HEURE As Integer
    Public SAMEDIPLAGE2MINUTES As Integer
    Public SAMEDIPLAGE3ACTIVE As Integer
    Public SAMEDIPLAGE3HEURE As Integer
    Public SAMEDIPLAGE3MINUTES As Integer
    Public SAMEDIPLAGE4ACTIVE As Integer
    Public SAMEDIPLAGE4HEURE As Integer
    Public SAMEDIPLAGE4MINUTES As Integer
    Public SAMEDIPLAGE5ACTIVE As Integer
    Public SAMEDIPLAGE5HEURE As Integer
    Public SAMEDIPLAGE5MINUTES As Integer
    Public SAMEDIPLAGE6ACTIVE As Integer
    Public SAMEDIPLAGE6HEURE As Integer
    Public SAMEDIPLAGE6MINUTES As Integer
    Public DIMANCHEPLAGE1ACTIVE As Integer
    Public DIMANCHEPLAGE1HEURE As Integer
    Public DIMANCHEPLAGE1MINUTES As Integer
    Public DIMANCHEPLAGE2ACTIVE As Integer
    Public DIMANCHEPLAGE2HEURE As Integer
    Public DIMANCHEPLAGE2MINUTES As Integer
    Public DIMANCHEPLAGE3ACTIVE As Integer
    Public DIMANCHEPLAGE3HEURE As Integer
    Public DIMANCHEPLAGE3MINUTES As Integer
    Public DIMANCHEPLAGE4ACTIVE As Integer
    Public DIMANCHEPLAGE4HEURE As Integer
    Public DIMANCHEPLAGE4MINUTES As Integer
    Public DIMANCHEPLAGE5ACTIVE As Integer
    Public DIMANCHEPLAGE5HEURE As Integer
    Public DIMANCHEPLAGE5MINUTES As Integer
    Public DIMANCHEPLAGE6ACTIVE As Integer
    Public DIMANCHEPLAGE6HEURE As Integer
    Public DIMANCHEPLAGE6MINUTES As Integer
#End Region

    ''' <summary>
    ''' Settings file next to the executable. It is read by LireINI and written by WriteINI, and its
    ''' changes are picked up by FileSystemWatch because the watcher's path is the same folder.
    ''' </summary>
    Private Fichier As String = Application.StartupPath & "\EacRecorder.ini"
    ''' <summary>
    ''' ANSI Win32 INI reader. It copies the value, or lpDefault when the key is missing, into
    ''' lpReturnedString, with at most nSize characters including the terminator. The returned
    ''' length is ignored by the callers here.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias _
       "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal _
       lpKeyName As String, ByVal lpDefault As String, ByVal _
       lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal _
       lpFileName As String) As Integer

    ''' <summary>
    ''' Capacity of the StringBuilder handed to GetPrivateProfileString, 32 × 1024 = 32768
    ''' characters. The same number is passed as nSize, so the API never writes past the buffer.
    ''' </summary>
    Private Const MAX_ENTRY As Integer = (1024 * 32)


    ''' <summary>
    ''' Language file read by LireLANG with the same INI API.
    ''' </summary>
    Private FichierLang As String = Application.StartupPath & "\language.lng"

    Private Const MAX_ENTRYLANG As Integer = (1024 * 32)

    ''' <summary>
    ''' Status file written by WState under section LASTERROR, key Service, with the values Started,
    ''' Stopped or Restart.
    ''' </summary>
    Private FichierEtat As String = Application.StartupPath & "\state.my"

    ''' <summary>
    ''' Startup path. It decides between running the schedule and quitting, and sets up the state
    ''' that the timers rely on.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ' Hides the form so the scheduler runs without a visible window.
        Me.Hide()
        ' Val turns a missing or empty Actif into 0, so an absent key leads to the WaitStop branch
        ' instead of raising an error.
        If Val(LireINI("GENERAL", "Actif")) = 1 Then

            ' Watches the program folder so that edits to EacRecorder.ini raise
            ' FileSystemWatch_Changed.
            FileSystemWatch.Path = Application.StartupPath
            ' These values must match what DayOfWeek gives when converted to a string. For
            ' example, a Tuesday gives "2", which matches mardi.
            lundi = "1"
            mardi = "2"
            mercredi = "3"
            jeudi = "4"
            vendredi = "5"
            samedi = "6"
            dimanche = "0"
            ' Slots must be loaded before LoopAll is enabled; otherwise the first ticks would see
            ' Actif and every slot as 0 and do nothing.
            ReadStuff()
            LoopAll.Enabled = True
        Else
            ' Exiting is handed to a timer tick instead of being done inside Load.
            WaitStop.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Reloads every setting from EacRecorder.ini into the fields. It is called once at startup and
    ''' again by Restart_Tick after a restart request. Each string from LireINI is converted
    ''' implicitly to Integer when assigned, so the file is expected to hold whole numbers for these
    ''' keys.
    ''' </summary>
    Public Sub ReadStuff()

        ' Records that the service is running in state.my before the settings are read.
        WState("LASTERROR", "Service", "Started")

        Actif = LireINI("GENERAL", "Actif")
        Mode = LireINI("GENERAL", "ModeSemaine")
        DossierSys = LireINI("GENERAL", "DossierSys")

        ' The slot reads follow one pattern: section DAY-PLAGEn with keys Active, Heure and
        ' Minutes, for n from 1 to 6 and for each of the seven days. A new slot needs a field, a
        ' read here and a check in CheckSemaine.
        LUNDIPLAGE1ACTIVE = LireINI("LUNDI-PLAGE1", "Active")
        LUNDIPLAGE1HEURE = LireINI("LUNDI-PLAGE1", "Heure")
        LUNDIPLAGE1MINUTES = LireINI("LUNDI-PLAGE1", "Minutes")

        LUNDIPLAGE2ACTIVE = LireINI("LUNDI-PLAGE2", "Active")
        LUNDIPLAGE2HEURE = LireINI("LUNDI-PLAGE2", "Heure")
        LUNDIPLAGE2MINUTES = LireINI("LUNDI-PLAGE2", "Minutes")

        LUNDIPLAGE3ACTIVE = LireINI("LUNDI-PLAGE3", "Active")
        LUNDIPLAGE3HEURE = LireINI("LUNDI-PLAGE3", "Heure")
        LUNDIPLAGE3MINUTES = LireINI("LUNDI-PLAGE3", "Minutes")

        LUNDIPLAGE4ACTIVE = LireINI("LUNDI-PLAGE4", "Active")
        LUNDIPLAGE4HEURE = LireINI("LUNDI-PLAGE4", "Heure")
        LUNDIPLAGE4MINUTES = LireINI("LUNDI-PLAGE4", "Minutes")

        LUNDIPLAGE5ACTIVE = LireINI("LUNDI-PLAGE5", "Active")
        LUNDIPLAGE5HEURE = LireINI("LUNDI-PLAGE5", "Heure")
        LUNDIPLAGE5MINUTES = LireINI("LUNDI-PLAGE5", "Minutes")

        LUNDIPLAGE6ACTIVE = LireINI("LUNDI-PLAGE6", "Active")
        LUNDIPLAGE6HEURE = LireINI("LUNDI-PLAGE6", "Heure")
        LUNDIPLAGE6MINUTES = LireINI("LUNDI-PLAGE6", "Minutes")

        MARDIPLAGE1ACTIVE = LireINI("MARDI-PLAGE1", "Active")
        MARDIPLAGE1HEURE = LireINI("MARDI-PLAGE1", "Heure")
        MARDIPLAGE1MINUTES = LireINI("MARDI-PLAGE1", "Minutes")

        MARDIPLAGE2ACTIVE = LireINI("MARDI-PLAGE2", "Active")
        MARDIPLAGE2HEURE = LireINI("MARDI-PLAGE2", "Heure")
        MARDIPLAGE2MINUTES = LireINI("MARDI-PLAGE2", "Minutes")

        MARDIPLAGE3ACTIVE = LireINI("MARDI-PLAGE3", "Active")
        MARDIPLAGE3HEURE = LireINI("MARDI-PLAGE3", "Heure")
        MARDIPLAGE3MINUTES = LireINI("MARDI-PLAGE3", "Minutes")

        MARDIPLAGE4ACTIVE = LireINI("MARDI-PLAGE4", "Active")
        MARDIPLAGE4HEURE = LireINI("MARDI-PLAGE4", "Heure")
        MARDIPLAGE4MINUTES = LireINI("MARDI-PLAGE4", "Minutes")

        MARDIPLAGE5ACTIVE = LireINI("MARDI-PLAGE5", "Active")
        MARDIPLAGE5HEURE = LireINI("MARDI-PLAGE5", "Heure")
        MARDIPLAGE5MINUTES = LireINI("MARDI-PLAGE5", "Minutes")

        MARDIPLAGE6ACTIVE = LireINI("MARDI-PLAGE6", "Active")
        MARDIPLAGE6HEURE = LireINI("MARDI-PLAGE6", "Heure")
        MARDIPLAGE6MINUTES = LireINI("MARDI-PLAGE6", "Minutes")

        MERCREDIPLAGE1ACTIVE = LireINI("MERCREDI-PLAGE1", "Active")
        MERCREDIPLAGE1HEURE = LireINI("MERCREDI-PLAGE1", "Heure")
        MERCREDIPLAGE1MINUTES = LireINI("MERCREDI-PLAGE1", "Minutes")

        MERCREDIPLAGE2ACTIVE = LireINI("MERCREDI-PLAGE2", "Active")
        MERCREDIPLAGE2HEURE = LireINI("MERCREDI-PLAGE2", "Heure")
        MERCREDIPLAGE2MINUTES = LireINI("MERCREDI-PLAGE2", "Minutes")

        MERCREDIPLAGE3ACTIVE = LireINI("MERCREDI-PLAGE3", "Active")
        MERCREDIPLAGE3HEURE = LireINI("MERCREDI-PLAGE3", "Heure")
        MERCREDIPLAGE3MINUTES = LireINI("MERCREDI-PLAGE3", "Minutes")

        MERCREDIPLAGE4ACTIVE = LireINI("MERCREDI-PLAGE4", "Active")
        MERCREDIPLAGE4HEURE = LireINI("MERCREDI-PLAGE4", "Heure")
        MERCREDIPLAGE4MINUTES = LireINI("MERCREDI-PLAGE4", "Minutes")

        MERCREDIPLAGE5ACTIVE = LireINI("MERCREDI-PLAGE5", "Active")
        MERCREDIPLAGE5HEURE = LireINI("MERCREDI-PLAGE5", "Heure")
        MERCREDIPLAGE5MINUTES = LireINI("MERCREDI-PLAGE5", "Minutes")

        MERCREDIPLAGE6ACTIVE = LireINI("MERCREDI-PLAGE6", "Active")
        MERCREDIPLAGE6HEURE = LireINI("MERCREDI-PLAGE6", "Heure")
        MERCREDIPLAGE6MINUTES = LireINI("MERCREDI-PLAGE6", "Minutes")

        JEUDIPLAGE1ACTIVE = LireINI("JEUDI-PLAGE1", "Active")
        JEUDIPLAGE1HEURE = LireINI("JEUDI-PLAGE1", "Heure")
        JEUDIPLAGE1MINUTES = LireINI("JEUDI-PLAGE1", "Minutes")

        JEUDIPLAGE2ACTIVE = LireINI("JEUDI-PLAGE2", "Active")
        JEUDIPLAGE2HEURE = LireINI("JEUDI-PLAGE2", "Heure")
        JEUDIPLAGE2MINUTES = LireINI("JEUDI-PLAGE2", "Minutes")

        JEUDIPLAGE3ACTIVE = LireINI("JEUDI-PLAGE3", "Active")
        JEUDIPLAGE3HEURE = LireINI("JEUDI-PLAGE3", "Heure")
        JEUDIPLAGE3MINUTES = LireINI("JEUDI-PLAGE3", "Minutes")

        JEUDIPLAGE4ACTIVE = LireINI("JEUDI-PLAGE4", "Active")
        JEUDIPLAGE4HEURE = LireINI("JEUDI-PLAGE4", "Heure")
        JEUDIPLAGE4MINUTES = LireINI("JEUDI-PLAGE4", "Minutes")

        JEUDIPLAGE5ACTIVE = LireINI("JEUDI-PLAGE5", "Active")
        JEUDIPLAGE5HEURE = LireINI("JEUDI-PLAGE5", "Heure")
        JEUDIPLAGE5MINUTES = LireINI("JEUDI-PLAGE5", "Minutes")

        JEUDIPLAGE6ACTIVE = LireINI("JEUDI-PLAGE6", "Active")
        JEUDIPLAGE6HEURE = LireINI("JEUDI-PLAGE6", "Heure")
        JEUDIPLAGE6MINUTES = LireINI("JEUDI-PLAGE6", "Minutes")

        VENDREDIPLAGE1ACTIVE = LireINI("VENDREDI-PLAGE1", "Active")
        VENDREDIPLAGE1HEURE = LireINI("VENDREDI-PLAGE1", "Heure")
        VENDREDIPLAGE1MINUTES = LireINI("VENDREDI-PLAGE1", "Minutes")

        VENDREDIPLAGE2ACTIVE = LireINI("VENDREDI-PLAGE2", "Active")
        VENDREDIPLAGE2HEURE = LireINI("VENDREDI-PLAGE2", "Heure")
        VENDREDIPLAGE2MINUTES = LireINI("VENDREDI-PLAGE2", "Minutes")

        VENDREDIPLAGE3ACTIVE = LireINI("VENDREDI-PLAGE3", "Active")
        VENDREDIPLAGE3HEURE = LireINI("VENDREDI-PLAGE3", "Heure")
        VENDREDIPLAGE3MINUTES = LireINI("VENDREDI-PLAGE3", "Minutes")

        VENDREDIPLAGE4ACTIVE = LireINI("VENDREDI-PLAGE4", "Active")
        VENDREDIPLAGE4HEURE = LireINI("VENDREDI-PLAGE4", "Heure")
        VENDREDIPLAGE4MINUTES = LireINI("VENDREDI-PLAGE4", "Minutes")

        VENDREDIPLAGE5ACTIVE = LireINI("VENDREDI-PLAGE5", "Active")
        VENDREDIPLAGE5HEURE = LireINI("VENDREDI-PLAGE5", "Heure")
        VENDREDIPLAGE5MINUTES = LireINI("VENDREDI-PLAGE5", "Minutes")

        VENDREDIPLAGE6ACTIVE = LireINI("VENDREDI-PLAGE6", "Active")
        VENDREDIPLAGE6HEURE = LireINI("VENDREDI-PLAGE6", "Heure")
        VENDREDIPLAGE6MINUTES = LireINI("VENDREDI-PLAGE6", "Minutes")

        SAMEDIPLAGE1ACTIVE = LireINI("SAMEDI-PLAGE1", "Active")
        SAMEDIPLAGE1HEURE = LireINI("SAMEDI-PLAGE1", "Heure")
        SAMEDIPLAGE1MINUTES = LireINI("SAMEDI-PLAGE1", "Minutes")

        SAMEDIPLAGE2ACTIVE = LireINI("SAMEDI-PLAGE2", "Active")
        SAMEDIPLAGE2HEURE = LireINI("SAMEDI-PLAGE2", "Heure")
        SAMEDIPLAGE2MINUTES = LireINI("SAMEDI-PLAGE2", "Minutes")

        SAMEDIPLAGE3ACTIVE = LireINI("SAMEDI-PLAGE3", "Active")
        SAMEDIPLAGE3HEURE = LireINI("SAMEDI-PLAGE3", "Heure")
        SAMEDIPLAGE3MINUTES = LireINI("SAMEDI-PLAGE3", "Minutes")

        SAMEDIPLAGE4ACTIVE = LireINI("SAMEDI-PLAGE4", "Active")
        SAMEDIPLAGE4HEURE = LireINI("SAMEDI-PLAGE4", "Heure")
        SAMEDIPLAGE4MINUTES = LireINI("SAMEDI-PLAGE4", "Minutes")

        SAMEDIPLAGE5ACTIVE = LireINI("SAMEDI-PLAGE5", "Active")
        SAMEDIPLAGE5HEURE = LireINI("SAMEDI-PLAGE5", "Heure")
        SAMEDIPLAGE5MINUTES = LireINI("SAMEDI-PLAGE5", "Minutes")

        SAMEDIPLAGE6ACTIVE = LireINI("SAMEDI-PLAGE6", "Active")
        SAMEDIPLAGE6HEURE = LireINI("SAMEDI-PLAGE6", "Heure")
        SAMEDIPLAGE6MINUTES = LireINI("SAMEDI-PLAGE6", "Minutes")

        DIMANCHEPLAGE1ACTIVE = LireINI("DIMANCHE-PLAGE1", "Active")
        DIMANCHEPLAGE1HEURE = LireINI("DIMANCHE-PLAGE1", "Heure")
        DIMANCHEPLAGE1MINUTES = LireINI("DIMANCHE-PLAGE1", "Minutes")

        DIMANCHEPLAGE2ACTIVE = LireINI("DIMANCHE-PLAGE2", "Active")
        DIMANCHEPLAGE2HEURE = LireINI("DIMANCHE-PLAGE2", "Heure")
        DIMANCHEPLAGE2MINUTES = LireINI("DIMANCHE-PLAGE2", "Minutes")

        DIMANCHEPLAGE3ACTIVE = LireINI("DIMANCHE-PLAGE3", "Active")
        DIMANCHEPLAGE3HEURE = LireINI("DIMANCHE-PLAGE3", "Heure")
        DIMANCHEPLAGE3MINUTES = LireINI("DIMANCHE-PLAGE3", "Minutes")

        DIMANCHEPLAGE4ACTIVE = LireINI("DIMANCHE-PLAGE4", "Active")
        DIMANCHEPLAGE4HEURE = LireINI("DIMANCHE-PLAGE4", "Heure")
        DIMANCHEPLAGE4MINUTES = LireINI("DIMANCHE-PLAGE4", "Minutes")

        DIMANCHEPLAGE5ACTIVE = LireINI("DIMANCHE-PLAGE5", "Active")
        DIMANCHEPLAGE5HEURE = LireINI("DIMANCHE-PLAGE5", "Heure")
        DIMANCHEPLAGE5MINUTES = LireINI("DIMANCHE-PLAGE5", "Minutes")

        DIMANCHEPLAGE6ACTIVE = LireINI("DIMANCHE-PLAGE6", "Active")
        DIMANCHEPLAGE6HEURE = LireINI("DIMANCHE-PLAGE6", "Heure")
        DIMANCHEPLAGE6MINUTES = LireINI("DIMANCHE-PLAGE6", "Minutes")

    End Sub

    ''' <summary>
    ''' Weekly mode. Every active slot of every day is passed to CheckNowSemaine with its day number
    ''' and slot number, and only slots whose day matches today can launch. The slot number is
    ''' passed as a string such as "3" and is converted to the Integer parameter Plage. The return
    ''' value is always 0 and is not used by LoopAll_Tick.
    ''' </summary>
    Function CheckSemaine()

        If LUNDIPLAGE1ACTIVE = 1 Then

            CheckNowSemaine(LUNDIPLAGE1HEURE, LUNDIPLAGE1MINUTES, lundi, "1")

        End If

        If LUNDIPLAGE2ACTIVE = 1 Then

            CheckNowSemaine(LUNDIPLAGE2HEURE, LUNDIPLAGE2MINUTES, lundi, "2")

        End If

        If LUNDIPLAGE3ACTIVE = 1 Then

            CheckNowSemaine(LUNDIPLAGE3HEURE, LUNDIPLAGE3MINUTES, lundi, "3")

        End If

        If LUNDIPLAGE4ACTIVE = 1 Then

            CheckNowSemaine(LUNDIPLAGE4HEURE, LUNDIPLAGE4MINUTES, lundi, "4")

        End If

        If LUNDIPLAGE5ACTIVE = 1 Then

            CheckNowSemaine(LUNDIPLAGE5HEURE, LUNDIPLAGE5MINUTES, lundi, "5")

        End If

        If LUNDIPLAGE6ACTIVE = 1 Then

            CheckNowSemaine(LUNDIPLAGE6HEURE, LUNDIPLAGE6MINUTES, lundi, "6")

        End If

        ' Tuesday slots use the same pattern as Monday, with mardi ("2") as the day to match.
        If MARDIPLAGE1ACTIVE = 1 Then

            CheckNowSemaine(MARDIPLAGE1HEURE, MARDIPLAGE1MINUTES, mardi, "1")

        End If

        If MARDIPLAGE2ACTIVE = 1 Then

            CheckNowSemaine(MARDIPLAGE2HEURE, MARDIPLAGE2MINUTES, mardi, "2")

        End If

        If MARDIPLAGE3ACTIVE = 1 Then

            CheckNowSemaine(MARDIPLAGE3HEURE, MARDIPLAGE3MINUTES, mardi, "3")

        End If

        If MARDIPLAGE4ACTIVE = 1 Then

            CheckNowSemaine(MARDIPLAGE4HEURE, MARDIPLAGE4MINUTES, mardi, "4")

        End If

        If MARDIPLAGE5ACTIVE = 1 Then

            CheckNowSemaine(MARDIPLAGE5HEURE, MARDIPLAGE5MINUTES, mardi, "5")

        End If

        If MARDIPLAGE6ACTIVE = 1 Then

            CheckNowSemaine(MARDIPLAGE6HEURE, MARDIPLAGE6MINUTES, mardi, "6")

        End If

        ' Wednesday slots, matched against mercredi ("3").
        If MERCREDIPLAGE1ACTIVE = 1 Then

            CheckNowSemaine(MERCREDIPLAGE1HEURE, MERCREDIPLAGE1MINUTES, mercredi, "1")

        End If

        If MERCREDIPLAGE2ACTIVE = 1 Then

            CheckNowSemaine(MERCREDIPLAGE2HEURE, MERCREDIPLAGE2MINUTES, mercredi, "2")

        End If

        If MERCREDIPLAGE3ACTIVE = 1 Then

            CheckNowSemaine(MERCREDIPLAGE3HEURE, MERCREDIPLAGE3MINUTES, mercredi, "3")

        End If

        If MERCREDIPLAGE4ACTIVE = 1 Then

            CheckNowSemaine(MERCREDIPLAGE4HEURE, MERCREDIPLAGE4MINUTES, mercredi, "4")

        End If

        If MERCREDIPLAGE5ACTIVE = 1 Then

            CheckNowSemaine(MERCREDIPLAGE5HEURE, MERCREDIPLAGE5MINUTES, mercredi, "5")

        End If

        If MERCREDIPLAGE6ACTIVE = 1 Then

            CheckNowSemaine(MERCREDIPLAGE6HEURE, MERCREDIPLAGE6MINUTES, mercredi, "6")

        End If

        ' Thursday slots, matched against jeudi ("4").
        If JEUDIPLAGE1ACTIVE = 1 Then

            CheckNowSemaine(JEUDIPLAGE1HEURE, JEUDIPLAGE1MINUTES, jeudi, "1")

        End If

        If JEUDIPLAGE2ACTIVE = 1 Then

            CheckNowSemaine(JEUDIPLAGE2HEURE, JEUDIPLAGE2MINUTES, jeudi, "2")

        End If

        If JEUDIPLAGE3ACTIVE = 1 Then

            CheckNowSemaine(JEUDIPLAGE3HEURE, JEUDIPLAGE3MINUTES, jeudi, "3")

        End If

        If JEUDIPLAGE4ACTIVE = 1 Then

            CheckNowSemaine(JEUDIPLAGE4HEURE, JEUDIPLAGE4MINUTES, jeudi, "4")

        End If

        If JEUDIPLAGE5ACTIVE = 1 Then

            CheckNowSemaine(JEUDIPLAGE5HEURE, JEUDIPLAGE5MINUTES, jeudi, "5")

        End If

        If JEUDIPLAGE6ACTIVE = 1 Then

            CheckNowSemaine(JEUDIPLAGE6HEURE, JEUDIPLAGE6MINUTES, jeudi, "6")

        End If


        ' Friday slots, matched against vendredi ("5").
        If VENDREDIPLAGE1ACTIVE = 1 Then

            CheckNowSemaine(VENDREDIPLAGE1HEURE, VENDREDIPLAGE1MINUTES, vendredi, "1")

        End If

        If VENDREDIPLAGE2ACTIVE = 1 Then

            CheckNowSemaine(VENDREDIPLAGE2HEURE, VENDREDIPLAGE2MINUTES, vendredi, "2")

        End If

        If VENDREDIPLAGE3ACTIVE = 1 Then

            CheckNowSemaine(VENDREDIPLAGE3HEURE, VENDREDIPLAGE3MINUTES, vendredi, "3")

        End If

        If VENDREDIPLAGE4ACTIVE = 1 Then

            CheckNowSemaine(VENDREDIPLAGE4HEURE, VENDREDIPLAGE4MINUTES, vendredi, "4")

        End If

        If VENDREDIPLAGE5ACTIVE = 1 Then

            CheckNowSemaine(VENDREDIPLAGE5HEURE, VENDREDIPLAGE5MINUTES, vendredi, "5")

        End If

        If VENDREDIPLAGE6ACTIVE = 1 Then

            CheckNowSemaine(VENDREDIPLAGE6HEURE, VENDREDIPLAGE6MINUTES, vendredi, "6")

        End If

        ' Saturday slots, matched against samedi ("6").
        If SAMEDIPLAGE1ACTIVE = 1 Then

            CheckNowSemaine(SAMEDIPLAGE1HEURE, SAMEDIPLAGE1MINUTES, samedi, "1")

        End If

        If SAMEDIPLAGE2ACTIVE = 1 Then

            CheckNowSemaine(SAMEDIPLAGE2HEURE, SAMEDIPLAGE2MINUTES, samedi, "2")

        End If

        If SAMEDIPLAGE3ACTIVE = 1 Then

            CheckNowSemaine(SAMEDIPLAGE3HEURE, SAMEDIPLAGE3MINUTES, samedi, "3")

        End If

        If SAMEDIPLAGE4ACTIVE = 1 Then

            CheckNowSemaine(SAMEDIPLAGE4HEURE, SAMEDIPLAGE4MINUTES, samedi, "4")

        End If

        If SAMEDIPLAGE5ACTIVE = 1 Then

            CheckNowSemaine(SAMEDIPLAGE5HEURE, SAMEDIPLAGE5MINUTES, samedi, "5")

        End If

        If SAMEDIPLAGE6ACTIVE = 1 Then

            CheckNowSemaine(SAMEDIPLAGE6HEURE, SAMEDIPLAGE6MINUTES, samedi, "6")

        End If

        ' Sunday slots, matched against dimanche ("0"), the value DayOfWeek.Sunday converts to.
        If DIMANCHEPLAGE1ACTIVE = 1 Then

            CheckNowSemaine(DIMANCHEPLAGE1HEURE, DIMANCHEPLAGE1MINUTES, dimanche, "1")

        End If

        If DIMANCHEPLAGE2ACTIVE = 1 Then

            CheckNowSemaine(DIMANCHEPLAGE2HEURE, DIMANCHEPLAGE2MINUTES, dimanche, "2")

        End If

        If DIMANCHEPLAGE3ACTIVE = 1 Then

            CheckNowSemaine(DIMANCHEPLAGE3HEURE, DIMANCHEPLAGE3MINUTES, dimanche, "3")

        End If

        If DIMANCHEPLAGE4ACTIVE = 1 Then

            CheckNowSemaine(DIMANCHEPLAGE4HEURE, DIMANCHEPLAGE4MINUTES, dimanche, "4")

        End If

        If DIMANCHEPLAGE5ACTIVE = 1 Then

            CheckNowSemaine(DIMANCHEPLAGE5HEURE, DIMANCHEPLAGE5MINUTES, dimanche, "5")

        End If

        If DIMANCHEPLAGE6ACTIVE = 1 Then

            CheckNowSemaine(DIMANCHEPLAGE6HEURE, DIMANCHEPLAGE6MINUTES, dimanche, "6")

        End If


        Return 0

    End Function

    ''' <summary>
    ''' Daily mode. Only the six LUNDI slots are consulted, and they are checked on every day of the
    ''' week through CheckNowJours, which does not look at the day.
    ''' </summary>
    Function CheckJours()

        If LUNDIPLAGE1ACTIVE = 1 Then

            CheckNowJours(LUNDIPLAGE1HEURE, LUNDIPLAGE1MINUTES, "1")

        End If

        If LUNDIPLAGE2ACTIVE = 1 Then

            CheckNowJours(LUNDIPLAGE2HEURE, LUNDIPLAGE2MINUTES, "2")

        End If

        If LUNDIPLAGE3ACTIVE = 1 Then

            CheckNowJours(LUNDIPLAGE3HEURE, LUNDIPLAGE3MINUTES, "3")

        End If

        If LUNDIPLAGE4ACTIVE = 1 Then

            CheckNowJours(LUNDIPLAGE4HEURE, LUNDIPLAGE4MINUTES, "4")

        End If

        If LUNDIPLAGE5ACTIVE = 1 Then

            CheckNowJours(LUNDIPLAGE5HEURE, LUNDIPLAGE5MINUTES, "5")

        End If

        If LUNDIPLAGE6ACTIVE = 1 Then

            CheckNowJours(LUNDIPLAGE6HEURE, LUNDIPLAGE6MINUTES, "6")

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Launches EacRecorder.exe for one slot when today matches Jour and the clock is on the slot's
    ''' hour and minute. Jourmb comes from converting the DayOfWeek enum to a string, which gives
    ''' its number, such as "5" on a Friday.
    ''' </summary>
    Function CheckNowSemaine(ByVal Heure As Integer, ByVal Minutes As Integer, ByVal Jour As String, ByVal Plage As Integer)

        Dim Jourmb As String = Now.DayOfWeek

        Select Case Jourmb

            ' Select Case with a single Case acts as a string equality test between today's number
            ' and the slot's day.
            Case Jour

                ' Hour and minute are joined without zero padding. At 9:05 this gives "9:5", and
                ' Heure=9, Minutes=5 below also gives "9:5", so both sides use the same format and
                ' match.
                Dim Heuremb As String = TimeOfDay.Hour & ":" & TimeOfDay.Minute

                ' While NoCheckAgain is running, no slot can fire. This covers repeated ticks in
                ' the same minute, and also a second slot set to the same day and minute, which is
                ' skipped because the first launch already set the lock.
                If Heuremb = (Heure & ":" & Minutes) AndAlso NoCheckAgain.Enabled = False Then

                    Dim JoursEng As String = Nothing


                    ' Turns today into the French day name used in the command-line switch. For
                    ' example, on a Wednesday with slot 2 the command ends in "/jourmercredi
                    ' /plage2".
                    If Now.DayOfWeek = DayOfWeek.Monday Then
                        JoursEng = "lundi"
                    ElseIf Now.DayOfWeek = DayOfWeek.Tuesday Then
                        JoursEng = "mardi"
                    ElseIf Now.DayOfWeek = DayOfWeek.Wednesday Then
                        JoursEng = "mercredi"
                    ElseIf Now.DayOfWeek = DayOfWeek.Thursday Then
                        JoursEng = "jeudi"
                    ElseIf Now.DayOfWeek = DayOfWeek.Friday Then
                        JoursEng = "vendredi"
                    ElseIf Now.DayOfWeek = DayOfWeek.Saturday Then
                        JoursEng = "samedi"
                    ElseIf Now.DayOfWeek = DayOfWeek.Sunday Then
                        JoursEng = "dimanche"
                    End If

                    ' Shell starts the process and returns without waiting for it, so the tick
                    ' continues straight to setting the lock.
                    Shell(Application.StartupPath & "\EacRecorder.exe /jour" & JoursEng & " /plage" & Plage)

                    ' One-shot lock. NoCheckAgain_Tick turns it off after 61 s.
                    NoCheckAgain.Enabled = True

                End If

        End Select

        ' The result is always 0, and CheckSemaine ignores it.
        Return 0

    End Function

    ''' <summary>
    ''' Daily-mode variant of CheckNowSemaine. It uses the same unpadded "H:M" comparison and the
    ''' same NoCheckAgain lock, skips the weekday test, and always passes /jourlundi with the slot
    ''' number.
    ''' </summary>
    Function CheckNowJours(ByVal Heure As Integer, ByVal Minutes As Integer, ByVal Plage As Integer)

        Dim Heuremb As String = TimeOfDay.Hour & ":" & TimeOfDay.Minute

        ' And evaluates both sides. Either way, a launch needs both the time match and the lock to
        ' be off.
        If (Heuremb = (Heure & ":" & Minutes)) And NoCheckAgain.Enabled = False Then

            Shell(Application.StartupPath & "\EacRecorder.exe /jourlundi /plage" & Plage)

            ' Locks further launches until NoCheckAgain_Tick turns the timer off.
            NoCheckAgain.Enabled = True

        End If

        Return 0
    End Function

    ''' <summary>
    ''' Reads one value from EacRecorder.ini. A missing section, a missing key or an exception all
    ''' give the empty string, because Chaine is both the API default and the Catch result.
    ''' </summary>
    Function LireINI(ByVal Entete As String, ByVal Variable As String) As String
        Dim Chaine As String = ""
        Try
            Dim sb As New StringBuilder(MAX_ENTRY)
            GetPrivateProfileString(Entete, Variable, Chaine, sb, MAX_ENTRY, Fichier)
            Return sb.ToString
        Catch
            Return Chaine
        End Try
    End Function

    ''' <summary>
    ''' Same reading scheme as LireINI, applied to language.lng, with an empty string as the
    ''' fallback.
    ''' </summary>
    Function LireLANG(ByVal Entete As String, ByVal Variable As String) As String
        Dim Chaine As String = ""
        Try
            Dim sb As New StringBuilder(MAX_ENTRYLANG)
            GetPrivateProfileString(Entete, Variable, Chaine, sb, MAX_ENTRYLANG, FichierLang)
            Return sb.ToString

        Catch
            Return Chaine
        End Try
    End Function

    ''' <summary>
    ''' Polling step. It does nothing unless the cached Actif is 1, then runs the mode chosen by
    ''' Mode. Each tick only compares the current minute; launches happen in CheckNowSemaine or
    ''' CheckNowJours.
    ''' </summary>
    Private Sub LoopAll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoopAll.Tick
        If Actif = 1 Then
            If Mode = 0 Then
                CheckJours()
            Else
                CheckSemaine()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the post-launch lock after one interval, so the next matching slot can launch.
    ''' </summary>
    Private Sub NoCheckAgain_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NoCheckAgain.Tick
        NoCheckAgain.Enabled = False
    End Sub

    ''' <summary>
    ''' Runs when the watcher reports a change in the program folder. It reads the INI from disk
    ''' each time, not from the cached fields, so an edit to Actif or Restart takes effect right
    ''' away.
    ''' </summary>
    Private Sub FileSystemWatch_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatch.Changed

        ' Writes Stopped to state.my before exiting, so the status file shows the shutdown.
        If Val(LireINI("GENERAL", "Actif")) = 0 Then

            WState("LASTERROR", "Service", "Stopped")

            Application.Exit()

        End If

        ' Restart is read as a string and compared with the number 1. Resetting it to "0" first
        ' means the change event raised by this write, or by later edits, does not trigger the
        ' reload again.
        If LireINI("GENERAL", "Restart") = 1 Then

            WriteINI("GENERAL", "Restart", "0")

            WState("LASTERROR", "Service", "Restart")

            ' ReadStuff is deferred to the Restart timer instead of being called inside the
            ' watcher event.
            Restart.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' Disables itself before reloading so the reload happens once per request. ReadStuff then
    ''' refreshes Actif, Mode and every slot, and writes Started to state.my.
    ''' </summary>
    Private Sub Restart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Restart.Tick
        Restart.Enabled = False
        ReadStuff()
    End Sub

    ''' <summary>
    ''' ANSI Win32 INI writer. It creates the file, section or key as needed, and its return value
    ''' is nonzero on success.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias _
    "WritePrivateProfileStringA" _
                             (ByVal lpApplicationName As String, _
                              ByVal lpKeyName As String, _
                              ByVal lpString As String, _
                              ByVal lpFileName As String) As Long

    ''' <summary>
    ''' Writes one key to state.my and returns True when WritePrivateProfileString reports success.
    ''' </summary>
    Public Function WState(ByVal Section As String, _
                      ByVal Cle As String, _
                      ByVal Valeur As String) As Boolean
        WState = 0 <> WritePrivateProfileString(Section, Cle, Valeur, FichierEtat)
    End Function

    ''' <summary>
    ''' Writes one key to EacRecorder.ini and returns True on success. Because that file sits in the
    ''' watched folder, the write can itself raise FileSystemWatch_Changed.
    ''' </summary>
    Public Function WriteINI(ByVal Section As String, ByVal Cle As String, _
                      ByVal Valeur As String) As Boolean

        WriteINI = 0 <> WritePrivateProfileString(Section, Cle, Valeur, Fichier)
    End Function

    ''' <summary>
    ''' Inactive-start exit. It disables the timer first so the exit is requested only once.
    ''' </summary>
    Private Sub WaitStop_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WaitStop.Tick
        WaitStop.Enabled = False
        Application.Exit()
    End Sub
End Class

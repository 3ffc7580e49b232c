' Holds the shared reader object and the path-and-query suffixes for the reader's web endpoints,
' each beginning with "/". Several suffixes are String.Format templates with numbered
' placeholders. The two settings arrays start as Nothing.
Option Infer On
Option Explicit On
Option Strict On

Imports Renci.SshNet
imports system.Collections.ObjectModel

Module modTagMasterConnection
''' <summary>
''' Shared by the whole program and Nothing until assigned, so it must be set before any member is
''' used.
''' </summary>
Public Reader As clsTagMaster 

''' <summary>
''' The four pulldata paths differ only in format (xml or json) and table (person or log).
''' </summary>
Public Const XMLPersonLocationEnding As String = "/cgi-bin/acts/pulldata.cgi?format=xml&table=person"
Public Const JSONPersonLocationEnding As String = "/cgi-bin/acts/pulldata.cgi?format=json&table=person"
Public Const XMLTableLogLocationEnding As String = "/cgi-bin/acts/pulldata.cgi?format=xml&table=log"
Public Const JSONTableLogLocationEnding As String = "/cgi-bin/acts/pulldata.cgi?format=json&table=log"
''' <summary>
''' Accept header value: HTML and XHTML get the default weight 1, XML 0.9, anything else 0.8.
''' </summary>
Public Const AcceptedString As String = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"

Public Const g_sURLEnding As String = "/cgi-bin/acts/personnel.cgi"
Public Const g_sImportBulk As String = "/cgi-bin/acts/personnel.cgi?action=importbulk"
Public Const g_sVendGate As String = "/cgi-bin/acts/events.cgi"
Public Const g_sPurgeDatabase As String = "/cgi-bin/acts/tools.cgi"
Public Const g_sDownloadPersonel As String = "/cgi-bin/acts/export.txt?rtype=export"
''' <summary>
''' Fill {0} with String.Format; for example, target 5 gives "...action=Edit&amp;target=5".
''' </summary>
Public Const g_sEditUser As String = "/cgi-bin/acts/personnel.cgi?action=Edit&target={0}"
Public Const g_sExportList As String = "/cgi-bin/acts/export.txt?rtype=export"
''' <summary>
''' String.Format must get seventeen arguments for {0} through {16}, or it throws FormatException.
''' DATA_PULLING and the contact fields are fixed.
''' </summary>
Public Const g_sACTSID As String = "/cgi-bin/genform.cgi?_CONF_=%2Ftag%2Fetc%2Facts.conf&READER_NAME={0}&ACTS_LEVEL={1}&ACTS_OPMODE={2}&ACTS_LOGMODE={3}&ACTS_RELMODE={4}&ACTS_INDMODE={5}&ACTS_BUZZMODE={6}&ACTS_OPENTIME={7}&ACTS_LOOP={8}&EXT_ANT_TYPE={9}&EXT_ANT_SUPPORT={10}&EXT_ANT_NAME={11}&EXT_ANT_LEVEL={12}&EXT_ANT_IP={13}&AUTO_PURGE={14}&VEND_REPORT={15}&DATA_PULLING=ON&UNLOCK_KEY={16}&COMPANY_NAME=%22Your+Company+Name%22&CONTACT_NAME=%22Supporter%22&CONTACT_ADDRESS=%22Your+Address%22&CONTACT_CITY=%22Your+City%22&CONTACT_STATE=%22Your+State%22&CONTACT_ZIP=%22Your+Zip+Code%22&CONTACT_COUNTRY=%22Your+Country%22&CONTACT_PHONE=%22Your+Phone%22&CONTACT_EMAIL=%22Your+Email%22&_SAVE_=Save+Settings"
''' <summary>
''' Fixed query with no placeholders.
''' </summary>
Public Const g_sDefaultSettings As String = "/cgi-bin/genform.cgi?_CONF_=%2Ftag%2Fetc%2Ftagd.conf&CARRIER1=ON&CARRIER2=OFF&READ_LEVEL1=100&READ_LEVEL2=100&EPC_SINGLE=OFF&EPC_CHMASK=F&EPC_EMULATION=NONE&EPC_MEMBANK=EPCSMID&EPC_CUSTFMT=&EPC_SESSION=0&EPC_TARGET=A&EPC_Q=-1&EPC_SELECT=*&EPC_ONTIME=250&EPC_OFFTIME=0&EPC_RANDTIME=ON&FILTER_TYPE=ONCE&FILTER_TIMEOUT=60000&READ_BEEP=OFF&READ_BLINK=OFF&BLINK_COLOR=GREEN&BLINK_DURATION=200&INPUT1_DEBOUNCE=ON&INPUT2_DEBOUNCE=ON&INPUT3_DEBOUNCE=ON&watchdog=ON&_FDEF_=Factory+Defaults"
''' <summary>
''' Reading Length or indexing either array while it is Nothing throws NullReferenceException.
''' </summary>
Public NetworkSettingsToFind() As String = Nothing
Public TagDSettingsToFind() As String = Nothing
End Module

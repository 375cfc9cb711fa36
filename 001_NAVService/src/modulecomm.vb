Option Compare Text
Imports System.Runtime.InteropServices

''' <summary>
''' Shared state, Windows service and session declarations, and the message translator used by other
''' parts of the service.
''' </summary>
Module Modulecomm

    ''' <summary>
    ''' Public module-level flags shared across the program; nothing in this module reads or writes
    ''' them, so their meaning is set by the code that uses them.
    ''' </summary>
    Public exitcom As Boolean
    Public Cancelar As Boolean
    Public waitCache As Boolean

    ''' <summary>
    ''' Fields follow the order of the Windows QUERY_SERVICE_CONFIG structure, with the path, group,
    ''' dependency and name members held as numeric values rather than strings.
    ''' </summary>
    Private Structure QUERY_SERVICE_CONFIG
        Dim dwServiceType As Long
        Dim dwStartType As Long
        Dim dwErrorControl As Long
        Dim lpBinaryPathName As Long
        Dim lpLoadOrderGroup As Long
        Dim dwTagId As Long
        Dim lpDependencies As Long
        Dim lpServiceStartName As Long
        Dim lpDisplayName As Long
    End Structure

    ''' <summary>
    ''' Fields follow the order of the Windows SERVICE_STATUS structure that QueryServiceStatus
    ''' reports; dwCurrentState is the value that e_ServiceState describes.
    ''' </summary>
    Private Structure SERVICE_STATUS
        Dim dwServiceType As Integer
        Dim dwCurrentState As Integer
        Dim dwControlsAccepted As Integer
        Dim dwWin32ExitCode As Integer
        Dim dwServiceSpecificExitCode As Integer
        Dim dwCheckPoint As Integer
        Dim dwWaitHint As Integer
    End Structure

    ''' <summary>
    ''' Values equal the Windows service state codes, from 1 for stopped through 7 for paused, so a
    ''' dwCurrentState value can be compared with them directly.
    ''' </summary>
    Public Enum e_ServiceState
        e_ServiceState_Stopped = 1
        e_ServiceState_StartPending = 2
        e_ServiceState_StopPending = 3
        e_ServiceState_Running = 4
        e_ServiceState_ContinuePending = 5
        e_ServiceState_PausePending = 6
        e_ServiceState_Paused = 7
    End Enum

    ''' <summary>
    ''' Values equal the Windows service start codes held in dwStartType: 0 boot, 1 system, 2
    ''' automatic, 3 manual and 4 disabled.
    ''' </summary>
    Public Enum e_ServiceType
        e_ServiceType_Disabled = &H4
        e_ServiceType_Manual = &H3
        e_ServiceType_Automatic = &H2
        e_ServiceType_SystemStart = &H1
        e_ServiceType_BootTime = &H0
    End Enum

    ''' <summary>
    ''' ANSI entry point; a service query runs in order: open the manager, pass its handle to
    ''' OpenService, query the service handle, then release both handles with CloseServiceHandle,
    ''' and a zero handle means the open failed.
    ''' </summary>
    Private Declare Function OpenSCManager Lib "advapi32.dll" Alias _
        "OpenSCManagerA" (ByVal lpMachineName As String, ByVal lpDatabaseName As _
    String, ByVal dwDesiredAccess As Integer) As IntPtr
    ''' <summary>
    ''' Windows reports the state in the SERVICE_STATUS layout declared above; a zero return means
    ''' the query failed.
    ''' </summary>
    Private Declare Function QueryServiceStatus Lib "advapi32.dll" (ByVal hService As _
        IntPtr, ByRef lpServiceStatus As SERVICE_STATUS) As Integer
    Public Declare Function CloseServiceHandle Lib "advapi32.dll" (ByVal _
        hSCObject As IntPtr) As Integer
    ''' <summary>
    ''' Needs a handle from OpenSCManager, and the handle it returns must also be passed to
    ''' CloseServiceHandle when done.
    ''' </summary>
    Public Declare Function OpenService Lib "advapi32.dll" Alias "OpenServiceA" _
    (ByVal hSCManager As IntPtr, ByVal lpServiceName As String, ByVal dwDesiredAccess As _
    Integer) As IntPtr

    Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
    ''' <summary>
    ''' Given the id from GetCurrentProcessId, writes this process's session number into the ByRef
    ''' argument; a zero return means the lookup failed and the argument is not meaningful.
    ''' </summary>
    Declare Function ProcessIdToSessionId Lib "kernel32.dll" (ByVal dwProcessId As Integer, ByRef pSessionId As Integer) As Integer

    ''' <summary>
    ''' Returns the input untouched when idioma is 0; otherwise a known Spanish phrase becomes
    ''' English only when idioma is 1, and for any other nonzero idioma a known phrase yields an
    ''' empty string because strres keeps its initial value. Example: with idioma 1, "Firmas
    ''' actualizadas" gives "Signatures updated"; with idioma 2 it gives ""; "Hola" gives "Hola"
    ''' either way.
    ''' </summary>
    Public Function multilanguage(ByVal str As String) As String
        Dim strres As String
        strres = ""

        If idioma = 0 Then
            strres = str
        Else
            ' Option Compare Text makes these matches ignore letter case, so "firmas actualizadas"
            ' also matches, but spaces and punctuation must agree exactly; only the first matching
            ' Case runs.
            Select Case str
                Case "Comenzando actualización"
                    If idioma = 1 Then
                        strres = "Starting update"
                    End If

                Case "Buscando actualizaciones"
                    If idioma = 1 Then
                        strres = "Searching updates"
                    End If

                ' The key keeps its trailing colon and space, so only the bare fragment matches;
                ' "Extrayendo archivo: a.dat" falls to Case Else and comes back in Spanish.
                Case "Extrayendo archivo: "
                    If idioma = 1 Then
                        strres = "Extracting file: "
                    End If

                Case "Extrayendo archivos"
                    If idioma = 1 Then
                        strres = "Extracting files"
                    End If

                Case "Implementando : "
                    If idioma = 1 Then
                        strres = "Implementing : "
                    End If

                Case "Borrando temporales"
                    If idioma = 1 Then
                        strres = "Deleting temporary files"
                    End If

                Case "Actualización cancelada"
                    If idioma = 1 Then
                        strres = "Update canceled"
                    End If

                Case "Error de actualización en T1"
                    If idioma = 1 Then
                        strres = "Error updating T1"
                    End If

                Case "Error de actualización en T1, se continuará con T2"
                    If idioma = 1 Then
                        strres = "T1 update failed, starting T2 update"
                    End If

                Case "Firmas T1 actualizadas"
                    If idioma = 1 Then
                        strres = "T1 signatures updated"
                    End If

                Case "Comenzando actualización de T2"
                    If idioma = 1 Then
                        strres = "Starting T2 update"
                    End If

                Case "Buscando actualizaciones de T2"
                    If idioma = 1 Then
                        strres = "Searching for T2 updates"
                    End If

                Case "Firmas T2 actualizadas"
                    If idioma = 1 Then
                        strres = "T2 signatures updated"
                    End If

                Case "Actualización finalizada"
                    If idioma = 1 Then
                        strres = "Update completed"
                    End If

                Case "Error en actualización "
                    If idioma = 1 Then
                        strres = "Update failed"
                    End If

                Case "Descargando archivo: "
                    If idioma = 1 Then
                        strres = "Downloading file: "
                    End If

                Case "Archivo finalizado "
                    If idioma = 1 Then
                        strres = "Completed file "
                    End If

                Case "Instalando actualización "
                    If idioma = 1 Then
                        strres = "Installing update "
                    End If

                Case "Tamaño de la actualización "
                    If idioma = 1 Then
                        strres = "Update size "
                    End If

                Case "Firmas actualizadas"
                    If idioma = 1 Then
                        strres = "Signatures updated"
                    End If

                Case "Error en actualización, verifique su configuración"
                    If idioma = 1 Then
                        strres = "Updating error, please check your settings"
                    End If

                ' This phrase appears again further down; since the first matching Case wins, this
                ' translation is the one returned.
                Case "Ubicación de actualización inválida"
                    If idioma = 1 Then
                        strres = "Invalid Update Location"
                    End If

                Case "Configuración de proxy inválida"
                    If idioma = 1 Then
                        strres = "Invalid Proxy Settings"
                    End If

                Case "Ubicación de actualización inválida"
                    If idioma = 1 Then
                        strres = "Update location void"
                    End If

                Case "Carpeta local inválida"
                    If idioma = 1 Then
                        strres = "Invalid Local Folder"
                    End If

                Case "Servicio no inicializado"
                    If idioma = 1 Then
                        strres = "Service is not initialized"
                    End If

                Case "La actualización no se instalo, de ser posible reinicie su sistema"
                    If idioma = 1 Then
                        strres = "The update could not be completed, please restart your system"
                    End If

                Case "No hay conexión con el servidor, intente de nuevo"
                    If idioma = 1 Then
                        strres = "No connection to server, please try again"
                    End If

                ' Status texts map to themselves under idioma 1, yet, like every known key, return
                ' an empty string for any other nonzero idioma.
                Case "Http status 202"
                    If idioma = 1 Then
                        strres = "Http status 202"
                    End If

                Case "Http status 402"
                    If idioma = 1 Then
                        strres = "Http status 402"
                    End If

                Case "Configuración de autentificación de proxy inválida"
                    If idioma = 1 Then
                        strres = "Invalid proxy authentication"
                    End If

                Case "Dirección de url inválida"
                    If idioma = 1 Then
                        strres = "Invalid URL address"
                    End If

                Case "Error de escritura verifica su carpeta local"
                    If idioma = 1 Then
                        strres = "Writing error, please check your local folder"
                    End If

                Case "Error en protocolo HTTP >400"
                    If idioma = 1 Then
                        strres = "HTTP Error> 400"
                    End If

                Case "Error de escritura de archivo, intente de nuevo"
                    If idioma = 1 Then
                        strres = "File writing error, please try again"
                    End If

                Case "Tiempo de espera alcanzado, intente de nuevo"
                    If idioma = 1 Then
                        strres = "Timeout error, please try again"
                    End If

                Case "Error de funcionamiento, librería HTTP"
                    If idioma = 1 Then
                        strres = "HTTP library error"
                    End If

                Case "Http status 404"
                    If idioma = 1 Then
                        strres = "Http status 404"
                    End If

                Case "Actualización cancelada"
                    If idioma = 1 Then
                        strres = "Update canceled"
                    End If

                Case "La actualización no pudo completarse, inténtelo más tarde"
                    If idioma = 1 Then
                        strres = "The update could not be completed, please try again later"
                    End If

                Case "Error de actualización, inténtelo de nuevo"
                    If idioma = 1 Then
                        strres = "Error updating, please try again"
                    End If

                ' The activation message is matched as two separate fragments with their own
                ' spaces and marks; a whole sentence such as "¡Activación X hecha corectamente!"
                ' matches neither and is returned unchanged.
                Case "¡Activación "
                    If idioma = 1 Then
                        strres = "Activation "
                    End If

                ' The leading space belongs to the key and to the English text alike.
                Case " hecha corectamente!"
                    If idioma = 1 Then
                        strres = " done correctly!"
                    End If

                ' Empty input gives an empty result for every idioma value, because strres already
                ' starts empty.
                Case ""
                    If idioma = 1 Then
                        strres = ""
                    End If

                ' Unlisted text passes through as is, whatever idioma holds.
                Case Else
                    strres = str

            End Select
        End If

        multilanguage = strres

    End Function

End Module

''' <summary>
''' The program's socket client: connects to a TCP server, sends text lines, and raises
''' DatosRecibidos with each line the server answers and Desconectado when the server closes,
''' both from its own reading thread.
''' </summary>
Public Class SocketCliente
    Public Event DatosRecibidos(ByVal datos As String)
    Public Event Desconectado()
    Private cliente As System.Net.Sockets.TcpClient
    Private lector As System.IO.StreamReader

    ''' <summary>
    ''' Returns False when no server answers at that address.
    ''' </summary>
    Public Function Conectar(ByVal servidor As String, ByVal puerto As Integer) As Boolean
        Try
            cliente = New System.Net.Sockets.TcpClient
            cliente.Connect(servidor, puerto)
            lector = New System.IO.StreamReader(cliente.GetStream(), System.Text.Encoding.UTF8)
            Dim hilo As New System.Threading.Thread(AddressOf Leer)
            hilo.IsBackground = True
            hilo.Start()
            Return True
        Catch ex As System.Net.Sockets.SocketException
            Return False
        End Try
    End Function

    Public Sub Enviar(ByVal datos As String)
        Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(datos & vbCrLf)
        Try
            cliente.GetStream().Write(b, 0, b.Length)
        Catch ex As System.IO.IOException
        End Try
    End Sub

    Public Sub Cerrar()
        cliente.Close()
    End Sub

    Private Sub Leer()
        Dim linea As String
        Try
            linea = lector.ReadLine()
            Do While linea IsNot Nothing
                RaiseEvent DatosRecibidos(linea)
                linea = lector.ReadLine()
            Loop
        Catch ex As System.Exception
        End Try
        RaiseEvent Desconectado()
    End Sub
End Class

''' <summary>
''' Holds a first and a second postal address as plain strings and opens a mapping web page for them
''' in the desktop's default browser. Callers set the address properties first. GetMap builds a map
''' query from the first address only. GetDriving builds a directions query with the first address
''' as the start and the second as the destination. Both methods launch the page through xdg-open
''' and wrap any launch failure in a new exception whose message names the method. Every field
''' starts as an empty string, so an unset part goes into the query as an empty parameter value.
''' </summary>
Public Class CMaps

    ''' <summary>
    ''' The first address is read by both GetMap and GetDriving.
    ''' </summary>
    Dim m_Country1 As String = ""
    Dim m_Address1 As String = ""
    Dim m_City1 As String = ""
    Dim m_State1 As String = ""
    Dim m_Zipcode1 As String = ""

    ''' <summary>
    ''' The second address is read only by GetDriving, as the destination.
    ''' </summary>
    Dim m_Country2 As String = ""
    Dim m_Address2 As String = ""
    Dim m_City2 As String = ""
    Dim m_State2 As String = ""
    Dim m_Zipcode2 As String = ""

    Public Property Country1() As String
        Get
            Return m_Country1
        End Get
        Set(ByVal Value As String)
            ' The inequality check only skips a redundant assignment and sets no flag. VB string
            ' comparison treats Nothing as equal to an empty string, so assigning Nothing while
            ' the field is empty leaves it as an empty string.
            If Value <> m_Country1 Then
                m_Country1 = Value
            End If
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return m_Address1
        End Get
        Set(ByVal Value As String)
            If Value <> m_Address1 Then
                m_Address1 = Value
            End If
        End Set
    End Property

    Public Property City1() As String
        Get
            Return m_City1
        End Get
        Set(ByVal Value As String)
            If Value <> m_City1 Then
                m_City1 = Value
            End If
        End Set
    End Property

    Public Property State1() As String
        Get
            Return m_State1
        End Get
        Set(ByVal Value As String)
            If Value <> m_State1 Then
                m_State1 = Value
            End If
        End Set
    End Property

    Public Property Zipcode1() As String
        Get
            Return m_Zipcode1
        End Get
        Set(ByVal Value As String)
            If Value <> m_Zipcode1 Then
                m_Zipcode1 = Value
            End If
        End Set
    End Property

    Public Property Country2() As String
        Get
            Return m_Country2
        End Get
        Set(ByVal Value As String)
            If Value <> m_Country2 Then
                m_Country2 = Value
            End If
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return m_Address2
        End Get
        Set(ByVal Value As String)
            If Value <> m_Address2 Then
                m_Address2 = Value
            End If
        End Set
    End Property

    Public Property City2() As String
        Get
            Return m_City2
        End Get
        Set(ByVal Value As String)
            If Value <> m_City2 Then
                m_City2 = Value
            End If
        End Set
    End Property

    Public Property State2() As String
        Get
            Return m_State2
        End Get
        Set(ByVal Value As String)
            If Value <> m_State2 Then
                m_State2 = Value
            End If
        End Set
    End Property

    Public Property Zipcode2() As String
        Get
            Return m_Zipcode2
        End Get
        Set(ByVal Value As String)
            If Value <> m_Zipcode2 Then
                m_Zipcode2 = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' No return type is declared and no value is returned, so a caller always receives Nothing;
    ''' the work is done by launching the browser.
    ''' </summary>
    Public Function GetMap()
        Dim oMapURL As String = ""
        Dim oProcess As New Process
        ' Each part is concatenated as given, so City1 set to Springfield appears in the query as
        ' city=Springfield.
        oMapURL = "http://www.mapquest.com/maps/map.adp?searchtype=address&formtype=search&countryid=&addtohistory=&country=" & m_Country1 & "&address=" & m_Address1 & "&city=" & m_City1 & "&state=" & m_State1 & "&zipcode=" & m_Zipcode1 & "&submit=Get%20Map"
        Try
            oProcess.StartInfo.CreateNoWindow = False
            ' xdg-open opens the URL in the default browser, and the call returns without waiting
            ' for the page. Mono 6.6 and later no longer hand a URL to it themselves.
            oProcess.Start("xdg-open", """" & oMapURL & """")
        Catch ex As Exception
            ' The new exception keeps only the original message with a method prefix, not the
            ' original exception type.
            Throw (New Exception("CMaps GetMap: " & ex.Message))
        End Try
    End Function

    Public Function GetDriving()
        Dim oMapURL As String = ""
        Dim oProcess As New Process
        ' Parameters prefixed with 1 carry the first address as the start, and those prefixed with
        ' 2 carry the second address as the destination.
        oMapURL = "http://www.mapquest.com/directions/main.adp?go=1&do=nw&un=m&2tabval=address&cl=EN&ct=NA&1tabval=address&1y=" & m_Country1 & "&1a=" & m_Address1 & "&1c=" & m_City1 & "&1s=" & m_State1 & "&1z=" & m_Zipcode1 & "&1ah=&2y=" & m_Country2 & "&2a=" & m_Address2 & "&2c=" & m_City2 & "&2s=" & m_State2 & "&2z=" & m_Zipcode2 & "&2ah=&idx=0&id=&aid="
        Try
            oProcess.StartInfo.CreateNoWindow = False
            ' Wrapping the URL in double quotes keeps an address that contains spaces as a single
            ' argument to xdg-open.
            oProcess.Start("xdg-open", """" & oMapURL & """")
        Catch ex As Exception
            Throw (New Exception("CMaps GetDriving: " & ex.Message))
        End Try
    End Function

End Class

' Holds one record as plain get/set properties over private fields, each starting at zero or an
' empty string, and gives it identity by a single key. Equals and GetHashCode both read only
' LogId, so two instances that differ in every other field still compare equal and hash alike when
' their LogId matches. Because that key is settable, LogId must not change while an instance sits
' in a hashed collection such as a Dictionary or HashSet, or it will be looked up under the wrong
' hash.
Namespace BOs

    Partial Public Class LogTimbrado

        Private pnLogId As Integer = 0
        Private pnEmpresaID As Integer = 0
        Private pcSerie As String = ""
        Private pnFolio As Decimal = 0
        Private pnProvTimbrado As Integer = 0
        ''' <summary>
        ''' Unlike the other fields this one has no initializer, so until FechaHora is set it holds
        ''' the default DateTime value.
        ''' </summary>
        Private pdFechaHora As DateTime
        Private pcOperacion As String = ""
        Private pcResultado As String = ""
        Private pcEnviado As String = ""
        ''' <summary>
        ''' Stored as a Byte, so TipoResultado only holds values from 0 to 255.
        ''' </summary>
        Private pnTiporesultado As Byte = 0

        ''' <summary>
        ''' Both sides must be of the exact same runtime type, so an instance of a derived class
        ''' never equals a base instance with the same LogId. After that check only LogId is
        ''' compared, and Serie, Folio, Resultado and the other fields are ignored.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ov As LogTimbrado
            If Me Is obj Then Return True
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then Return False
            ov = DirectCast(obj, LogTimbrado)
            Return Not (ov Is Nothing) _
                And Me.LogId = ov.LogId
        End Function

        ''' <summary>
        ''' Hashes text built from a fixed prefix and LogId, for example LogId 42 gives "LogId|42",
        ''' so every pair that Equals treats as equal yields the same string and therefore the same
        ''' hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return ("LogId" & "|" & pnLogId).GetHashCode()
        End Function

        Public Overridable Property LogId() As Integer
            Get
                Return pnLogId
            End Get
            Set(ByVal value As Integer)
                pnLogId = value
            End Set
        End Property

        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal value As Integer)
                pnEmpresaID = value
            End Set
        End Property

        Public Overridable Property Serie() As String
            Get
                Return pcSerie
            End Get
            Set(ByVal value As String)
                pcSerie = value
            End Set
        End Property

        Public Overridable Property Folio() As Decimal
            Get
                Return pnFolio
            End Get
            Set(ByVal value As Decimal)
                pnFolio = value
            End Set
        End Property

        Public Overridable Property ProvTimbrado() As Integer
            Get
                Return pnProvTimbrado
            End Get
            Set(ByVal value As Integer)
                pnProvTimbrado = value
            End Set
        End Property

        Public Overridable Property FechaHora() As DateTime
            Get
                Return pdFechaHora
            End Get
            Set(ByVal value As DateTime)
                pdFechaHora = value
            End Set
        End Property

        Public Overridable Property Operacion() As String
            Get
                Return pcOperacion
            End Get
            Set(ByVal value As String)
                pcOperacion = value
            End Set
        End Property

        Public Overridable Property Enviado() As String
            Get
                Return pcEnviado
            End Get
            Set(ByVal value As String)
                pcEnviado = value
            End Set
        End Property

        Public Overridable Property Resultado() As String
            Get
                Return pcResultado
            End Get
            Set(ByVal value As String)
                pcResultado = value
            End Set
        End Property

        Public Overridable Property TipoResultado() As Byte
            Get
                Return pnTiporesultado
            End Get
            Set(ByVal value As Byte)
                pnTiporesultado = value
            End Set
        End Property

    End Class
End Namespace

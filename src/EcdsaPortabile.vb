Imports System.Security.Cryptography
Imports Org.BouncyCastle.Asn1.Nist
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Crypto.Signers
Imports Org.BouncyCastle.Math

''' <summary>
''' ECDSA P-256 con SHA-256 appoggiato a BouncyCastle, per i runtime che non ne hanno uno proprio
''' (Mono: ECDsa.Create solleva NotImplementedException). Firme nel formato di .NET, r e s
''' concatenati in 64 byte. La verifica e' la stessa, rigorosa, del runtime di Windows.
''' </summary>
Friend NotInheritable Class EcdsaPortabile
    Inherits ECDsa

    Private Const LATO As Integer = 32
    Private ReadOnly _pubblica As ECPublicKeyParameters
    Private ReadOnly _privata As ECPrivateKeyParameters

    ''' <summary>L'ECDsa del runtime dove esiste, altrimenti questa classe.</summary>
    Public Shared Function Crea(parametri As ECParameters) As ECDsa
        Try
            Return ECDsa.Create(parametri)
        Catch ex As NotImplementedException
            Return New EcdsaPortabile(parametri)
        End Try
    End Function

    Private Sub New(parametri As ECParameters)
        Dim curva = NistNamedCurves.GetByName("P-256")
        Dim dominio As New ECDomainParameters(curva.Curve, curva.G, curva.N, curva.H)
        ' The point is validated: one that is not on the curve throws ArgumentException.
        _pubblica = New ECPublicKeyParameters(dominio.ValidatePublicPoint(
            curva.Curve.CreatePoint(New BigInteger(1, parametri.Q.X), New BigInteger(1, parametri.Q.Y))), dominio)
        If parametri.D IsNot Nothing Then _privata = New ECPrivateKeyParameters(New BigInteger(1, parametri.D), dominio)
        KeySizeValue = 256
    End Sub

    Public Overrides Function SignHash(hash As Byte()) As Byte()
        If _privata Is Nothing Then Throw New CryptographicException("Chiave privata assente.")
        Dim firmatario As New ECDsaSigner()
        firmatario.Init(True, _privata)
        Dim rs = firmatario.GenerateSignature(hash)
        Dim firma(2 * LATO - 1) As Byte
        rs(0).ToByteArrayUnsigned().CopyTo(firma, LATO - rs(0).ToByteArrayUnsigned().Length)
        rs(1).ToByteArrayUnsigned().CopyTo(firma, 2 * LATO - rs(1).ToByteArrayUnsigned().Length)
        Return firma
    End Function

    Public Overrides Function VerifyHash(hash As Byte(), signature As Byte()) As Boolean
        If signature Is Nothing OrElse signature.Length <> 2 * LATO Then Return False
        Dim verificatore As New ECDsaSigner()
        verificatore.Init(False, _pubblica)
        Return verificatore.VerifySignature(hash, New BigInteger(1, signature, 0, LATO), New BigInteger(1, signature, LATO, LATO))
    End Function

    Protected Overrides Function HashData(data As Byte(), offset As Integer, count As Integer, hashAlgorithm As HashAlgorithmName) As Byte()
        If hashAlgorithm <> HashAlgorithmName.SHA256 Then Throw New CryptographicException("Solo SHA-256.")
        Using sha = SHA256.Create()
            Return sha.ComputeHash(data, offset, count)
        End Using
    End Function
End Class

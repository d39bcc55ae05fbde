' Normalizes tenant identifiers by trimming, lowercasing and cutting them to MaxLength, then
' checking the result against a pattern; NormalizeTenantId returns Nothing for unusable input, and
' the other functions build on it, mapping that Nothing to DefaultTenantId.
Imports System.Text.RegularExpressions

''' <summary>
''' Provides validation and normalization logic for tenant identifiers.
''' </summary>
Public Module TenantHelper

    Public Const DefaultTenantId As String = "default"
    Public Const MaxLength As Integer = 64

    ''' <summary>
    ''' The \z anchor matches only at the very end of the string, so a trailing newline cannot pass
    ''' the way it could with $.
    ''' </summary>
    Private ReadOnly _validPattern As New Regex("^[a-z0-9_\-]+\z", RegexOptions.Compiled)

    Public Function NormalizeTenantId(value As String) As String
        If value Is Nothing Then
            Return Nothing
        End If

        Dim normalized As String = value.Trim()
        If normalized.Length = 0 Then
            Return Nothing
        End If

        normalized = normalized.ToLowerInvariant()
        If normalized.Length > MaxLength Then
            ' Truncation comes before the pattern check, so an over-long but valid id is
            ' shortened, not rejected: 70 valid characters yield their first 64.
            normalized = normalized.Substring(0, MaxLength)
        End If

        If Not _validPattern.IsMatch(normalized) Then
            Return Nothing
        End If

        Return normalized
    End Function

    Public Function IsValidTenantId(value As String) As Boolean
        Return NormalizeTenantId(value) IsNot Nothing
    End Function

    Public Function NormalizeOrDefault(value As String) As String
        Return If(NormalizeTenantId(value), DefaultTenantId)
    End Function

    Public Function IsDefaultTenant(value As String) As Boolean
        ' Empty or invalid input normalizes to the default, so IsDefaultTenant("  ") and
        ' IsDefaultTenant("bad id!") both return True.
        Return String.Equals(NormalizeOrDefault(value), DefaultTenantId, StringComparison.OrdinalIgnoreCase)
    End Function

End Module

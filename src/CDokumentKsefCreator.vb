''' <summary>
''' Builds a new CDokumentKsef bound to the given database object from one KSeF InvoiceSummary by
''' copying it field by field. The copied data covers the buyer, the seller, every third subject,
''' the optional authorized subject, the form code and the invoice's amounts, hashes, dates and
''' flags.
''' </summary>
Public Class CDokumentKsefCreator

    Public Shared Function Create(lInvoiceSummary As KSeF.Client.Core.Models.Invoices.InvoiceSummary, lDb As CDb) As CDokumentKsef
        Dim lRet As New CDokumentKsef(lDb)

        With lInvoiceSummary
            With .Buyer
                With .Identifier
                    lRet.BuyerIdentifierType = .Type
                    lRet.BuyerIdentifierValue = .Value
                End With
                lRet.BuyerName = .Name
            End With

            With .Seller
                lRet.SellerNip = .Nip
                lRet.SellerName = .Name
            End With

            ' Each third subject in the summary becomes one CThirdSubject, appended in the same
            ' order as in the summary.
            For Each lThirdSubjects As KSeF.Client.Core.Models.Invoices.ThirdSubjects In .ThirdSubjects
                Dim lThirdSubject As New CDokumentKsef.CThirdSubjects.CThirdSubject(lDb)
                With lThirdSubjects.Identifier
                    lThirdSubject.IdentifierType = .Type
                    ' A missing identifier value is stored as "" instead of Nothing; the buyer
                    ' identifier value gets no such substitution.
                    If IsNothing(.Value) Then
                        lThirdSubject.IdentifierValue = ""
                    Else
                        lThirdSubject.IdentifierValue = .Value
                    End If
                End With
                lThirdSubject.Name = lThirdSubjects.Name
                lThirdSubject.Role = lThirdSubjects.Role
                lRet.ThirdSubjects.Add(lThirdSubject)
            Next

            lRet.AcquisitionDate = .AcquisitionDate
            ' Only AuthorizedSubject is checked for Nothing; Buyer, Seller, their Identifier and
            ' FormCode are read directly, so a summary lacking any of them makes Create throw.
            If Not IsNothing(.AuthorizedSubject) Then
                With .AuthorizedSubject
                    lRet.AuthorizedSubjectNip = .Nip
                    lRet.AuthorizedSubjectName = .Name
                    lRet.AuthorizedSubjectRole = .Role
                End With
            End If


            lRet.Currency = .Currency

            With .FormCode
                lRet.FormCodeSchemaVersion = .SchemaVersion
                lRet.FormCodeSystemCode = .SystemCode
                lRet.FormCodeValue = .Value
            End With

            ' The remaining values are copied as they are, with no conversion or validation.
            lRet.GrossAmount = .GrossAmount
            lRet.HasAttachment = .HasAttachment
            lRet.HashOfCorrectedInvoice = .HashOfCorrectedInvoice
            lRet.InvoiceHash = .InvoiceHash
            lRet.InvoiceNumber = .InvoiceNumber
            lRet.InvoiceType = .InvoiceType
            lRet.InvoicingDate = .InvoicingDate
            lRet.InvoicingMode = .InvoicingMode
            lRet.IsSelfInvoicing = .IsSelfInvoicing
            lRet.IssueDate = .IssueDate
            lRet.KsefNumber = .KsefNumber
            lRet.NetAmount = .NetAmount
            lRet.PermanentStorageDate = .PermanentStorageDate
            lRet.VatAmount = .VatAmount
        End With

        Return lRet
    End Function

End Class

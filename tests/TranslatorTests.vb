Imports EnterpriseCommon.Core

Public Class TranslatorTests

    <Fact>
    Public Sub PhrasesAreCollectedTranslatedAndKeyed()
        Dim ds As DataSet = TranslatorHelper.CreateTranslationDataset()
        TranslatorHelper.AddPhrase("Customer", ds)
        TranslatorHelper.AddPhrase("Customer", ds)
        ' Adding a phrase twice keeps a single row.
        Assert.Equal(1, ds.Tables(TranslatorHelper.TableTranslation).Rows.Count)
        ' A phrase with no translation yet yields Nothing, as does a phrase that was never added.
        Assert.Null(TranslatorHelper.Translate("Customer", ds))
        ds.Tables(TranslatorHelper.TableTranslation).Rows(0)(TranslatorHelper.ColTranslation) = "Kunde"
        Assert.Equal("Kunde", TranslatorHelper.Translate("Customer", ds))
        Assert.Null(TranslatorHelper.Translate("Order", ds))

        ' Runs of spaces, tabs and line breaks collapse to single spaces, the ends are trimmed and
        ' the trailing colon is removed.
        Assert.Equal("Customer name", TranslatorHelper.Normalize(" Customer" & vbTab & vbCrLf & " name: "))
        ' Label2Key splits CustomerID before ID and adds a leading space. It drops colons, digits
        ' and extra spaces, so punctuation alone gives an empty key.
        Assert.Equal(" Customer ID", TranslatorHelper.Label2Key("CustomerID:"))
        Assert.Equal(" Order date", TranslatorHelper.Label2Key("Order   date2"))
        Assert.Equal("", TranslatorHelper.Label2Key(" .: "))

        ' Until LanguageList is set there is no index. After that, the result is the language's
        ' position in the list, or -1 if it is absent.
        Assert.Equal(-1, TranslatorHelper.GetLanguageIndex(SupportedLanguage.French))
        TranslatorHelper.LanguageList = {New KeyValuePair(Of String, String)("English", "English"), New KeyValuePair(Of String, String)("French", "Français")}
        Assert.Equal(1, TranslatorHelper.GetLanguageIndex(SupportedLanguage.French))
        Assert.Equal(-1, TranslatorHelper.GetLanguageIndex(SupportedLanguage.German))
    End Sub

End Class

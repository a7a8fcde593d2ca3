''' <summary>
''' Holds German HTML texts for automatic reply emails about messages the portal could not process,
''' plus two plain subject lines. Texts with numbered placeholders such as {0} fit String.Format.
''' The wrapping text takes a reason as its {0}, and the HTML fragments below have the shape of such
''' a reason. Multi-line literals keep their line breaks and indentation, which HTML rendering
''' collapses to spaces.
''' </summary>
Public Class EmailStrings
    Public Const EMAIL_WRAPPING_TEXT As String = "<html><body style=''font-family:""Arial"";font-size:10.0pt''>Sehr geehrte Damen und Herren,<br/><br/> 
        das Portal konnte die von Ihnen gesandte Email leider nicht verarbeiten! <br><br> Grund: {0}<p>Bitte prüfen Sie die Email und nehmen Sie bei Bedarf mit uns Kontakt auf.<p>    
        Vielen Dank für Ihr Verständnis.<br>Mit freundlichen Grüßen<br>Ihre IT-Abteilung</body></html>"

    Public Const EMAIL_SUBJECT_TEXT As String = "<p>Der Betreff der Original-Email war: <em>{0}</em></p>"
    Public Const EMAIL_SUBJECT_REJECTED As String = "Beleg abgelehnt"
    Public Const EMAIL_SUBJECT_EXCEPTION As String = "Unbehandelte Ausnahme"
    ''' <summary>
    ''' {0} is the message ID and {1} the error description, while {2} sits inside a pre element, so
    ''' its line breaks and spacing stay visible.
    ''' </summary>
    Public Const EMAIL_UNHANDLED_EXCEPTION As String = "
        <p>Beim Verarbeiten der Datei mit der Message ID '{0}' ist ein schwerer Fehler aufgetreten.</p>
        <p>Fehlerbeschreibung: {1}</p>
        <pre>{2}</pre>
    "

    Public Const EMAIL_MISSINGPROPERTIES_1 As String = "<p>Die angehängte Datei entspricht nicht dem ZUGFeRD-Format: {0}</p>"
    ''' <summary>
    ''' Unlike the first part, this text has no placeholder, so it can be used without a
    ''' String.Format call.
    ''' </summary>
    Public Const EMAIL_MISSINGPROPERTIES_2 As String = "<p>Die folgenden Eigenschaften wurden als ERFORDERLICH eingestuft, wurden aber nicht gefunden:<p/>"

    Public Const EMAIL_MD5_ERROR As String = "<p>Die von Ihnen gesendete Rechnung wurde bereits von unserem System verarbeitet.</p>"
    Public Const EMAIL_TOO_MUCH_FERDS As String = "<p>Ihre Email enthielt mehr als ein ZUGFeRD-Dokument.</p>"
    Public Const EMAIL_NO_FERDS As String = "<p>Ihre Email enthielt keine Dokumente.</p>"

    ''' <summary>
    ''' With {0} = 10 and {1} = "a.pdf", the limit reads as &lt;strong&gt;10 MB&lt;/strong&gt; and
    ''' "a.pdf" becomes the only list item.
    ''' </summary>
    Public Const EMAIL_FILE_SIZE_REACHED As String = "
        <p>Die von Ihnen gesendete Rechnung oder einer der Rechnungs-Anhänge überschreitet die erlaubte Größe von <strong>{0} MB</strong>.</p>
        <p>Die folgende Datei hat die erlaubte Größe überschritten:<ul>
            <li>{1}</li>
        </ul></p>
    "
    Public Const EMAIL_INVALID_DOCUMENT As String = "
        <p>Ihre Email enthielt ein ZUGFeRD Dokument, welches aber inkorrekt formatiert wurde.</p>
        <p>Mögliche Gründe für ein inkorrektes Format:<ul>
            <li>Betrags-Werte weisen ungültiges Format auf (25,01 anstatt 25.01)</li>
        </ul></p>
    "
End Class

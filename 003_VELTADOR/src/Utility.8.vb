Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Web
Imports BRIDATOR.Data.AccessLayer
Imports BRIDATOR.Utilities
Imports VB = Microsoft.VisualBasic
Imports FTS = BRIDATOR.Data.AccessLayer.FieldTypes.String
Imports BRIDATOR.BrowserInformation
Imports Microsoft.ApplicationServer.Caching
Imports Newtonsoft.Json

Partial Friend Module Utility

#Region "File Extensions"

   ''' <summary>
   ''' Return the mime type based on the file extesion
   ''' </summary>
   ''' <param name="fileNameOrExtension">Thw extension or the file name</param>
   ''' <returns>The mim type</returns>
   Public Function GetContentType(ByVal fileNameOrExtension As String) As String

      ' The type comes only from the name and never from the file contents. No input string
      ' makes this function throw or return Nothing.
      If fileNameOrExtension IsNot Nothing Then

         ' Lowering is culture-invariant, so "FILE.PDF" matches "pdf" whatever the server
         ' culture is. Culture-sensitive lowering can map letters such as "I" to a different
         ' character and miss a case label.
         Dim extension As String = fileNameOrExtension.ToLowerInvariant()

         ' Only the text after the last dot counts, so "archive.tar.gz" gives "gz" and
         ' "report.final.pdf" gives "pdf". With no dot the whole lowered string is used, so
         ' "PDF", ".pdf" and "x.pdf" all reach the same case. A dot in a folder name with none
         ' in the file name gives a value such as "folder\file", which matches nothing and
         ' falls back to HTML.
         Dim lastIndexOfDot As Integer = extension.LastIndexOf(".", StringComparison.Ordinal)
         ' A dot in the last position gives an empty string here, not an exception, because
         ' Substring at the string length returns an empty string.
         If lastIndexOfDot >= 0 Then extension = extension.Substring(lastIndexOfDot + 1).ToLowerInvariant()

         ' A trailing dot, as in "name.", leaves an empty extension, and so does an empty
         ' input. Both skip the lookup and get the HTML fallback.
         If Not String.IsNullOrEmpty(extension) Then

            ' Every case label must stay lowercase, because the extension has already been
            ' lowered. A label written with capitals would never match.
            Select Case extension

               '"evy": "application/envoy",
               Case "evy"
                  Return "application/envoy"
               '"fif": "application/fractals",
               Case "fif"
                  Return "application/fractals"
               '"spl": "application/futuresplash",
               Case "spl"
                  Return "application/futuresplash"
               '"hta": "application/hta",
               Case "hta"
                  Return "application/hta"
               '"acx": "application/internet-property-stream",
               Case "acx"
                  Return "application/internet-property-stream"
               '"hqx": "application/mac-binhex40",
               Case "hqx"
                  Return "application/mac-binhex40"
               '"doc": "application/msword",
               Case "doc", "dot"
                  ' A "dot" template gets the same type as a "doc" document. Only the newer
                  ' "dotx" and "dotm" templates have their own template types.
                  Return "application/msword"
               '"docx": "application/vnd.openxmlformats-officedocument.wordprocessingml.document",
               Case "docx"
                  Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
               '"dotx": "application/vnd.openxmlformats-officedocument.wordprocessingml.template",
               Case "dotx"
                  Return "application/vnd.openxmlformats-officedocument.wordprocessingml.template"
               '"docm": "application/vnd.ms-word.document.macroEnabled.12",
               Case "docm"
                  Return "application/vnd.ms-word.document.macroEnabled.12"
               '"dotm": "application/vnd.ms-word.template.macroEnabled.12",
               Case "dotm"
                  Return "application/vnd.ms-word.template.macroEnabled.12"
               '"bin": "application/octet-stream"
               Case "bin", "class", "dms", "exe", "lha", "lzh", "arf", "wrf", "fbx", "obj"
                  ' This is the generic binary type for extensions with no more specific entry
                  ' here. It covers executables, class files, several archive formats and 3D
                  ' model files.
                  Return "application/octet-stream"
               '"3mf": "application/vnd.ms-package.3dmanufacturing-3dmodel+xml",
               Case "3mf"
                  Return "application/vnd.ms-package.3dmanufacturing-3dmodel+xml"
               '"ply": "application/pla",
               Case "ply"
                  Return "application/pla"
               '"stl": "application/sla",
               Case "stl"
                  Return "application/sla"
               '"glb": "model/gltf-binary",
               Case "glb"
                  Return "model/gltf-binary"
               '"oda": "application/oda",
               Case "oda"
                  Return "application/oda"
               '"axs": "application/olescript",
               Case "axs"
                  Return "application/olescript"
               '"pdf": "application/pdf",
               Case "pdf"
                  Return "application/pdf"
               '"prf": "application/pics-rules",
               Case "prf"
                  Return "application/pics-rules"
               '"p10": "application/pkcs10",
               Case "p10"
                  Return "application/pkcs10"
               '"wma": "audio/x-ms-wma",
               '"wax": "audio/x-ms-wax",
               Case "wma", "wax"
                  ' The extension is joined into the result, so "WAX" becomes "audio/x-ms-wax".
                  ' This only gives the listed types because the case labels limit which
                  ' extensions arrive here. Any label added to this case changes the returned
                  ' text too.
                  Return "audio/x-ms-" & extension
               '"wmv": "video/x-ms-wmv",
               '"wvx": "video/x-ms-wvx",
               '"wm": "video/x-ms-wm",
               '"wmx": "video/x-ms-wmx",
               Case "wmv", "wvx", "wm", "wmx"
                  ' The extension is joined into the result, so "wmv" gives "video/x-ms-wmv"
                  ' and "wm" gives "video/x-ms-wm". A label added here becomes part of the
                  ' returned type.
                  Return "video/x-ms-" & extension
               '"crl": "application/pkix-crl",
               Case "crl"
                  Return "application/pkix-crl"
               '"ai": "application/postscript",
               '"eps": "application/postscript",
               '"ps": "application/postscript",
               Case "ai", "eps", "ps"
                  ' "ai", "eps" and "ps" are all returned as PostScript.
                  Return "application/postscript"
               '"rtf": "application/rtf",
               Case "rtf"
                  Return "application/rtf"
               '"setpay": "application/set-payment-initiation",
               Case "setpay"
                  Return "application/set-payment-initiation"
               '"setreg": "application/set-registration-initiation",
               Case "setreg"
                  Return "application/set-registration-initiation"
               '"xla": "application/vnd.ms-excel",
               '"xlc": "application/vnd.ms-excel",
               '"xlm": "application/vnd.ms-excel",
               '"xls": "application/vnd.ms-excel",
               '"xlt": "application/vnd.ms-excel",
               '"xlw": "application/vnd.ms-excel",
               Case "xla", "xlc", "xlm", "xls", "xlt", "xlw"
                  ' All the older binary Excel extensions share one type. The newer Open XML
                  ' and macro-enabled formats have their own cases below.
                  Return "application/vnd.ms-excel"
               '"xlsx": "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
               Case "xlsx"
                  Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
               '"xltx": "application/vnd.openxmlformats-officedocument.spreadsheetml.template",
               Case "xltx"
                  Return "application/vnd.openxmlformats-officedocument.spreadsheetml.template"
               '"xlsm": "application/vnd.ms-excel.sheet.macroEnabled.12",
               Case "xlsm"
                  Return "application/vnd.ms-excel.sheet.macroEnabled.12"
               '"xltm": "application/vnd.ms-excel.template.macroEnabled.12",
               Case "xltm"
                  Return "application/vnd.ms-excel.template.macroEnabled.12"
               '"xlam": "application/vnd.ms-excel.addin.macroEnabled.12" ,
               Case "xlam"
                  Return "application/vnd.ms-excel.addin.macroEnabled.12"
               '"xlsb": "application/vnd.ms-excel.sheet.binary.macroEnabled.12",
               Case "xlsb"
                  Return "application/vnd.ms-excel.sheet.binary.macroEnabled.12"
               '"sst": "application/vnd.ms-pkicertstore",
               Case "sst"
                  Return "application/vnd.ms-pkicertstore"
               '"cat": "application/vnd.ms-pkiseccat",
               Case "cat"
                  Return "application/vnd.ms-pkiseccat"
               '"pot": "application/vnd.ms-powerpoint",
               '"pps": "application/vnd.ms-powerpoint",
               '"ppt": "application/vnd.ms-powerpoint",
               '"ppa": "application/vnd.ms-powerpoint",
               Case "pot", "pps", "ppt", "ppa"
                  ' All the older binary PowerPoint extensions share one type. Each newer
                  ' format has its own case below.
                  Return "application/vnd.ms-powerpoint"
               '"pptx": "application/vnd.openxmlformats-officedocument.presentationml.presentation",
               Case "pptx"
                  Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
               '"potx": "application/vnd.openxmlformats-officedocument.presentationml.template",
               Case "potx"
                  Return "application/vnd.openxmlformats-officedocument.presentationml.template"
               '"ppsx": "application/vnd.openxmlformats-officedocument.presentationml.slideshow",
               Case "ppsx"
                  Return "application/vnd.openxmlformats-officedocument.presentationml.slideshow"
               '"ppam": "application/vnd.ms-powerpoint.addin.macroEnabled.12",
               Case "ppam"
                  Return "application/vnd.ms-powerpoint.addin.macroEnabled.12"
               '"pptm": "application/vnd.ms-powerpoint.presentation.macroEnabled.12",
               Case "pptm"
                  Return "application/vnd.ms-powerpoint.presentation.macroEnabled.12"
               '"potm": "application/vnd.ms-powerpoint.template.macroEnabled.12",
               Case "potm"
                  Return "application/vnd.ms-powerpoint.template.macroEnabled.12"
               '"ppsm": "application/vnd.ms-powerpoint.slideshow.macroEnabled.12",
               Case "ppsm"
                  Return "application/vnd.ms-powerpoint.slideshow.macroEnabled.12"
               '"mpp": "application/vnd.ms-project",
               Case "mpp"
                  Return "application/vnd.ms-project"
               '"wcm": "application/vnd.ms-works",
               '"wdb": "application/vnd.ms-works",
               '"wks": "application/vnd.ms-works",
               '"wps": "application/vnd.ms-works",
               Case "wcm", "wdb", "wks", "wps"
                  ' All four Works extensions share one type.
                  Return "application/vnd.ms-works"
               '"hlp": "application/winhlp",
               Case "hlp"
                  Return "application/winhlp"
               '"bcpio": "application/x-bcpio",
               Case "bcpio"
                  Return "application/x-bcpio"
               '"cdf": "application/x-cdf",
               Case "cdf"
                  Return "application/x-cdf"
               '"z": "application/x-compress",
               Case "z"
                  ' This single-letter extension matches "file.Z" too, because of the lowering
                  ' above.
                  Return "application/x-compress"
               '"tgz": "application/x-compressed",
               Case "tgz"
                  Return "application/x-compressed"
               '"cpio": "application/x-cpio",
               Case "cpio"
                  Return "application/x-cpio"
               '"csh": "application/x-csh",
               Case "csh"
                  Return "application/x-csh"
               '"dcr": "application/x-director",
               '"dir": "application/x-director",
               '"dxr": "application/x-director",
               Case "dcr", "dir", "dxr"
                  ' All three Director extensions share one type.
                  Return "application/x-director"
               '"dvi": "application/x-dvi",
               Case "dvi"
                  Return "application/x-dvi"
               '"gtar": "application/x-gtar",
               Case "gtar"
                  Return "application/x-gtar"
               '"gz": "application/x-gzip",
               Case "gz"
                  Return "application/x-gzip"
               '"hdf": "application/x-hdf",
               Case "hdf"
                  Return "application/x-hdf"
               '"ins": "application/x-internet-signup",
               '"isp": "application/x-internet-signup",
               Case "ins", "isp"
                  ' "ins" and "isp" share one type.
                  Return "application/x-internet-signup"
               '"iii": "application/x-iphone",
               Case "iii"
                  Return "application/x-iphone"
               '"js": "application/javascript",
               Case "js"
                  Return "application/javascript"
               '"latex": "application/x-latex",
               Case "latex"
                  Return "application/x-latex"
               '"mdb": "application/x-msaccess",
               Case "mdb"
                  Return "application/x-msaccess"
               '"crd": "application/x-mscardfile",
               Case "crd"
                  Return "application/x-mscardfile"
               '"clp": "application/x-msclip",
               Case "clp"
                  Return "application/x-msclip"
               '"dll": "application/x-msdownload",
               Case "dll"
                  Return "application/x-msdownload"
               '"m13": "application/x-msmediaview",
               '"m14": "application/x-msmediaview",
               '"mvb": "application/x-msmediaview",
               Case "m13", "m14", "mvb"
                  ' All three media view extensions share one type.
                  Return "application/x-msmediaview"
               '"wmf": "application/x-msmetafile",
               Case "wmf"
                  Return "application/x-msmetafile"
               '"mny": "application/x-msmoney",
               Case "mny"
                  Return "application/x-msmoney"
               '"pub": "application/x-mspublisher",
               Case "pub"
                  Return "application/x-mspublisher"
               '"scd": "application/x-msschedule",
               Case "scd"
                  Return "application/x-msschedule"
               '"trm": "application/x-msterminal",
               Case "trm"
                  Return "application/x-msterminal"
               '"wri": "application/x-mswrite",
               Case "wri"
                  Return "application/x-mswrite"
               '"pma": "application/x-perfmon",
               '"pmc": "application/x-perfmon",
               '"pml": "application/x-perfmon",
               '"pmr": "application/x-perfmon",
               '"pmw": "application/x-perfmon",
               Case "pma", "pmc", "pml", "pmr", "pmw"
                  ' All five Performance Monitor extensions share one type.
                  Return "application/x-perfmon"
               '"p12": "application/x-pkcs12",
               '"pfx": "application/x-pkcs12",
               Case "p12", "pfx"
                  ' "p12" and "pfx" share one type.
                  Return "application/x-pkcs12"
               '"p7b": "application/x-pkcs7-certificates",
               '"spc": "application/x-pkcs7-certificates",
               Case "p7b", "spc"
                  ' "p7b" and "spc" share one type.
                  Return "application/x-pkcs7-certificates"
               '"p7r": "application/x-pkcs7-certreqresp",
               Case "p7r"
                  Return "application/x-pkcs7-certreqresp"
               '"p7c": "application/x-pkcs7-mime",
               '"p7m": "application/x-pkcs7-mime",
               Case "p7c", "p7m"
                  ' "p7c" and "p7m" share one type.
                  Return "application/x-pkcs7-mime"
               '"p7s": "application/x-pkcs7-signature",
               Case "p7s"
                  Return "application/x-pkcs7-signature"
               '"sh": "application/x-sh",
               Case "sh"
                  Return "application/x-sh"
               '"shar": "application/x-shar",
               Case "shar"
                  Return "application/x-shar"
               '"swf": "application/x-shockwave-flash",
               Case "swf"
                  Return "application/x-shockwave-flash"
               '"sit": "application/x-stuffit",
               Case "sit"
                  Return "application/x-stuffit"
               '"sv4cpio": "application/x-sv4cpio",
               Case "sv4cpio"
                  Return "application/x-sv4cpio"
               '"sv4crc": "application/x-sv4crc",
               Case "sv4crc"
                  Return "application/x-sv4crc"
               '"tar": "application/x-tar",
               Case "tar"
                  Return "application/x-tar"
               '"tcl": "application/x-tcl",
               Case "tcl"
                  Return "application/x-tcl"
               '"tex": "application/x-tex",
               Case "tex"
                  Return "application/x-tex"
               '"texi": "application/x-texinfo",
               '"texinfo": "application/x-texinfo",
               Case "texi", "texinfo"
                  ' Both Texinfo spellings share one type.
                  Return "application/x-texinfo"
               '"roff": "application/x-troff",
               '"t": "application/x-troff",
               '"tr": "application/x-troff",
               Case "roff", "t", "tr"
                  ' "t" is a single letter, so any name ending in ".t" or ".T" is reported as
                  ' troff.
                  Return "application/x-troff"
               '"man": "application/x-troff-man",
               Case "man"
                  Return "application/x-troff-man"
               '"me": "application/x-troff-me",
               Case "me"
                  Return "application/x-troff-me"
               '"ms": "application/x-troff-ms",
               Case "ms"
                  Return "application/x-troff-ms"
               '"ustar": "application/x-ustar",
               Case "ustar"
                  Return "application/x-ustar"
               '"src": "application/x-wais-source",
               Case "src"
                  Return "application/x-wais-source"
               '"cer": "application/x-x509-ca-cert",
               '"crt": "application/x-x509-ca-cert",
               '"der": "application/x-x509-ca-cert",
               Case "cer", "crt", "der"
                  ' Certificate files get one type whether the name ends in "cer", "crt" or
                  ' "der".
                  Return "application/x-x509-ca-cert"
               '"pko": "application/ynd.ms-pkipko",
               Case "pko"
                  Return "application/ynd.ms-pkipko"
               '"zip": "application/zip",
               Case "zip"
                  Return "application/zip"
               '"au": "audio/basic",
               '"snd": "audio/basic",
               Case "au", "snd"
                  ' "au" and "snd" share one type.
                  Return "audio/basic"
               '"flac": "audio/flac",
               Case "flac"
                  Return "audio/flac"
               '"mid": "audio/mid",
               '"rmi": "audio/mid",
               Case "mid", "rmi"
                  ' "mid" and "rmi" share one type.
                  Return "audio/mid"
               '"mp3": "audio/mpeg",
               Case "mp3"
                  Return "audio/mpeg"
               '"aif": "audio/x-aiff",
               '"aiff": "audio/x-aiff",
               '"aifc": "audio/x-aiff",
               Case "aif", "aiff", "aifc"
                  ' All three AIFF spellings share one type.
                  Return "audio/x-aiff"
               '"m3u": "audio/x-mpegurl",
               Case "m3u"
                  Return "audio/x-mpegurl"
               '"m4a": "audio/x-m4a",
               Case "m4a"
                  Return "audio/x-m4a"
               '"ra": "audio/x-pn-realaudio",
               '"ram": "audio/x-pn-realaudio",
               Case "ra", "ram"
                  ' "ra" and "ram" share one type.
                  Return "audio/x-pn-realaudio"
               '"vox": "audio/vox",
               Case "vox"
                  Return "audio/vox"
               '"wav": "audio/x-wav",
               Case "wav"
                  Return "audio/x-wav"
               '"bmp": "image/bmp",
               Case "bmp"
                  Return "image/bmp"
               '"cod": "image/cis-cod",
               Case "cod"
                  Return "image/cis-cod"
               '"gif": "image/gif",
               Case "gif"
                  Return "image/gif"
               '"ief": "image/ief",
               Case "ief"
                  Return "image/ief"
               '"jpe": "image/jpeg",
               '"jpeg": "image/jpeg",
               '"jpg": "image/jpeg",
               Case "jpe", "jpeg", "jpg"
                  ' Three spellings of the JPEG extension share one type.
                  Return "image/jpeg"
               '"jfif": "image/pipeg",
               Case "jfif"
                  Return "image/pipeg"
               '"svg": "image/svg+xml",
               Case "svg"
                  Return "image/svg+xml"
               '"tif": "image/tiff",
               '"tiff": "image/tiff",
               Case "tif", "tiff"
                  ' Both TIFF spellings share one type.
                  Return "image/tiff"
               '"ras": "image/x-cmu-raster",
               Case "ras"
                  Return "image/x-cmu-raster"
               '"cmx": "image/x-cmx",
               Case "cmx"
                  Return "image/x-cmx"
               '"ico": "image/x-icon",
               Case "ico"
                  Return "image/x-icon"
               '"pnm": "image/x-portable-anymap",
               Case "pnm"
                  Return "image/x-portable-anymap"
               '"png": "image/png",
               Case "png"
                  Return "image/png"
               '"pbm": "image/x-portable-bitmap",
               Case "pbm"
                  Return "image/x-portable-bitmap"
               '"pgm": "image/x-portable-graymap",
               Case "pgm"
                  Return "image/x-portable-graymap"
               '"ppm": "image/x-portable-pixmap",
               Case "ppm"
                  Return "image/x-portable-pixmap"
               '"rgb": "image/x-rgb",
               Case "rgb"
                  Return "image/x-rgb"
               '"xbm": "image/x-xbitmap",
               Case "xbm"
                  Return "image/x-xbitmap"
               '"xpm": "image/x-xpixmap",
               Case "xpm"
                  Return "image/x-xpixmap"
               '"xwd": "image/x-xwindowdump",
               Case "xwd"
                  Return "image/x-xwindowdump"
               '"mht": "message/rfc822",
               '"mhtml": "message/rfc822",
               '"nws": "message/rfc822",
               Case "mht", "mhtml", "nws"
                  ' Saved web archives and news files are returned as a mail message type.
                  Return "message/rfc822"
               '"css": "text/css",
               Case "css"
                  Return "text/css"
               '"323": "text/h323",
               Case "323"
                  ' The extension is compared as text, so "file.323" matches here and is never
                  ' read as a number.
                  Return "text/h323"
               '"htm": "text/html",
               '"html": "text/html",
               '"stm": "text/html",
               Case "htm", "html", "stm"
                  ' These extensions return the same type as the fallback below. Removing this
                  ' case would not change the result for them.
                  Return "text/html"
               '"uls": "text/iuls",
               Case "uls"
                  Return "text/iuls"
               '"bas": "text/plain",
               '"c": "text/plain",
               '"h": "text/plain",
               '"txt": "text/plain",
               Case "bas", "c", "h", "txt"
                  ' Source files such as "c", "h" and "bas" are returned as plain text.
                  Return "text/plain"
               '"rtx": "text/richtext",
               Case "rtx"
                  Return "text/richtext"
               '"sct": "text/scriptlet",
               Case "sct"
                  Return "text/scriptlet"
               '"tsv": "text/tab-separated-values",
               Case "tsv"
                  Return "text/tab-separated-values"
               '"htt": "text/webviewhtml",
               Case "htt"
                  Return "text/webviewhtml"
               '"htc": "text/x-component",
               Case "htc"
                  Return "text/x-component"
               '"etx": "text/x-setext",
               Case "etx"
                  Return "text/x-setext"
               '"vcf": "text/x-vcard",
               Case "vcf"
                  Return "text/x-vcard"
               '"mp2": "video/mpeg",
               '"mpa": "video/mpeg",
               '"mpe": "video/mpeg",
               '"mpeg": "video/mpeg",
               '"mpg": "video/mpeg",
               '"mpv2": "video/mpeg",
               Case "mp2", "mpa", "mpe", "mpeg", "mpg", "mpv2"
                  ' Six MPEG extensions, including "mp2" and "mpa", are returned as video.
                  Return "video/mpeg"
               '"mp4": "video/mp4",
               Case "mp4"
                  Return "video/mp4"
               '"m4v": "video/x-m4v",
               Case "m4v"
                  Return "video/x-m4v"
               '"ogg": "video/ogg",
               Case "ogg"
                  Return "video/ogg"
               '"webm": "video/webm",
               Case "webm"
                  Return "video/webm"
               '"flv": "video/x-flv",
               Case "flv"
                  Return "video/x-flv"
               '"mov": "video/quicktime",
               '"qt": "video/quicktime",
               Case "mov", "qt"
                  ' "mov" and "qt" share one type.
                  Return "video/quicktime"
               '"lsf": "video/x-la-asf",
               '"lsx": "video/x-la-asf",
               Case "lsf", "lsx"
                  ' "lsf" and "lsx" share one type.
                  Return "video/x-la-asf"
               '"asf": "video/x-ms-asf",
               '"asr": "video/x-ms-asf",
               '"asx": "video/x-ms-asf",
               Case "asf", "asr", "asx"
                  ' All three ASF extensions share one type.
                  Return "video/x-ms-asf"
               '"avi": "video/x-msvideo",
               Case "avi"
                  Return "video/x-msvideo"
               '"movie": "video/x-sgi-movie",
               Case "movie"
                  Return "video/x-sgi-movie"
               '"flr": "x-world/x-vrml",
               '"vrml": "x-world/x-vrml",
               '"wrl": "x-world/x-vrml",
               '"wrz": "x-world/x-vrml",
               '"xaf": "x-world/x-vrml",
               '"xof": "x-world/x-vrml"
               Case "flr", "vrml", "wrl", "wrz", "xaf", "xof"
                  ' All six VRML extensions share one type.
                  Return "x-world/x-vrml"
            End Select
         End If
      End If

      ' This is returned for Nothing, for an empty string, for a name ending in a dot, and for
      ' any extension not listed. A caller cannot tell an unknown file from a real HTML file by
      ' the result alone.
      Return "text/html"

   End Function

#End Region

End Module

/*
 * Sends HTTPS POST requests and turns the outcome into a ResponseCode plus output strings. One
 * overload sends URL-encoded form fields; the other builds a multipart/form-data body from text
 * fields and files read from disk. Both write the body to a non-keep-alive request and read the
 * whole reply into responseText on success. When the server answers with an error status, both
 * parse an XML body with Type, Number and Description elements into errorSource, the returned code
 * and errorMessage. Only the first overload sets the process-wide
 * ServicePointManager.SecurityProtocol, which later requests also inherit.
 */
#pragma warning disable 1591
namespace BRIDATOR.WebServices.Client_2_0
{
  using System;
  using System.Collections.Generic;
  using System.Text;
  using System.Net;
  using System.IO;
  using System.Xml;

  internal class Service
  {
    #region Methods
    /// <summary>
    /// Makes an HTTPS POST to the specified service with the passed fields
    /// </summary>
    /// <returns>Where in the request the error happened</returns>
    /// <param name="server">Server to connect to</param>
    /// <param name="service">Service on Server to request</param>
    /// <param name="postValues">Fields to be passed to the service</param>
    /// <param name="responseText">(OUTPUT) The response of the HTTPS request</param>
    /// <param name="errorSource">(OUTPUT) Where the program error occured, if any</param>
    /// <param name="errorMessage">(OUTPUT) An error message, if any</param>
    public static ResponseCode RequestService(string server, string service, Dictionary<string, string> postValues, ref string responseText, ref string errorSource, ref string errorMessage)
    {
      // Start from ClientError; every path below overwrites it, and Success is set only after the
      // response body has been read.
      ResponseCode response = ResponseCode.ClientError;

      try
      {
        StringBuilder data = new StringBuilder("");
        UriBuilder uBuild = new UriBuilder(Uri.UriSchemeHttps, server);
        uBuild.Path = service;

        // A null postValues gives an empty body, but the POST is still sent.
        if (postValues != null)
        {
          // Each pair becomes key=escapedValue& with the key left unescaped, e.g. {a: "x y"} gives
          // "a=x%20y&", trailing ampersand included.
          foreach (string key in postValues.Keys)
          {
            data.Append(key);
            data.Append("=");
            data.Append(Uri.EscapeDataString(postValues[key]));
            data.Append("&");
          }
        }

        // After EscapeDataString the text is ASCII, so the UTF-8 byte count used for ContentLength
        // equals the character count.
        byte[] buffer = new UTF8Encoding().GetBytes(data.ToString());

        //HttpWebRequest will verify cert and throw a WebException if invalid.
        HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uBuild.Uri);

        request.KeepAlive = false;
        request.Method = "POST";
        request.ContentLength = buffer.Length;
        request.ContentType = "application/x-www-form-urlencoded";

        // This is a static setting shared by all later requests in the process, and it must be set
        // before GetRequestStream opens the connection.
        System.Net.ServicePointManager.SecurityProtocol = (System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12);

        // The body must be fully written and the stream closed before GetResponse sends the
        // request and waits for the reply.
        Stream sWrite = request.GetRequestStream();
        sWrite.Write(buffer, 0, buffer.Length);
        sWrite.Close();

        // A non-success HTTP status throws a WebException here, which carries the server's
        // response.
        HttpWebResponse hRes = (HttpWebResponse)request.GetResponse();

        Stream sRead = hRes.GetResponseStream();

        responseText = new StreamReader(sRead).ReadToEnd();

        sRead.Close();

        hRes.Close();
        response = ResponseCode.Success;
      }
      catch (WebException ex)
      {
        // The server replied with an error status, and its body is expected to be XML.
        if (ex.Response != null)
        {     
          Stream xStream = null;
          XmlReader xReader = null;
          try 
          {
            xStream = ex.Response.GetResponseStream();
            xReader = XmlReader.Create(xStream);

            // ReadToFollowing only moves forward, so Type, Number and Description must appear in
            // that order. Number is cast straight to ResponseCode, so a number not listed in the
            // enum still comes through as an unnamed value.
            xReader.ReadToFollowing("Type");
            errorSource = xReader.ReadElementContentAsString();
            xReader.ReadToFollowing("Number");
            response = (ResponseCode)xReader.ReadElementContentAsInt();
            xReader.ReadToFollowing("Description");
            errorMessage = xReader.ReadElementContentAsString();
          }
          catch (XmlException)
          {
            // Malformed XML or a non-integer Number replaces anything already read with fixed
            // server texts.
            response = ResponseCode.ApplicationError;
            errorSource = "Server";
            errorMessage = "Server error";
          }
          finally
          {
            xReader.Close();
            xStream.Close();
            ex.Response.Close();
          }
        }
        else
        {
          // No HTTP response arrived, e.g. a connection or certificate failure.
          response = ResponseCode.ClientError;
          errorSource = "Client";
          errorMessage = ex.Message;
        }
      }
      catch (Exception ex)
      {
        // Any other exception, including one from building the URI, counts as a client-side
        // failure.
        response = ResponseCode.ClientError;
        errorSource = "Client";
        errorMessage = ex.Message;
      }

      return response;
    }

    /// <summary>
    /// Same outputs and error handling as the other overload, but sends a multipart body; files
    /// must not be null, since it is enumerated directly.
    /// </summary>
    public static ResponseCode RequestService(string server, string service, Dictionary<string, string> postValues, List<FileUpload> files, ref string responseText, ref string errorSource, ref string errorMessage)
    {
      ResponseCode response = ResponseCode.ClientError;

      try
      {
        UriBuilder uBuild = new UriBuilder(Uri.UriSchemeHttps, server);
        uBuild.Path = service;

        // The boundary is kept in its "--" delimiter form; the Content-Type header gets it without
        // the dashes, e.g. "--<guid>" becomes boundary=<guid>.
        string boundary = "--" + Guid.NewGuid().ToString();

        StringBuilder dataStr = new StringBuilder();

        if (postValues != null)
        {
          foreach (string key in postValues.Keys)
          {
            
            // Each text part is a line break, the delimiter, a Content-Disposition header, a blank
            // line and then the raw, unescaped value. The line break before the first delimiter
            // falls in the preamble.
            dataStr.AppendLine();
            dataStr.AppendLine(boundary);
            dataStr.Append("Content-Disposition: form-data; name=\"");
            dataStr.Append(key);
            dataStr.AppendLine("\"");
            dataStr.AppendLine();
            dataStr.Append(postValues[key]);
          }
        }

        UTF8Encoding utf8 = new UTF8Encoding();

        // curLength is the write offset into data and equals data.Length after each append.
        int curLength = 0;

        byte[] data = utf8.GetBytes(dataStr.ToString());
        curLength = data.Length;

        foreach (FileUpload f in files)
        {
          StringBuilder fileHeader = new StringBuilder();

          fileHeader.AppendLine();
          fileHeader.AppendLine(boundary);
          fileHeader.Append("Content-Disposition: form-data; name=\"");
          fileHeader.Append(f.FormName);
          fileHeader.Append("\"; filename=\"");
          fileHeader.Append(f.FileName);
          fileHeader.AppendLine("\"");
          fileHeader.Append("Content-Type: ");
          fileHeader.AppendLine(f.ContentType);
          fileHeader.AppendLine();

          byte[] headerData = utf8.GetBytes(fileHeader.ToString());

          // Each piece is appended by growing the array, then copying at the old end, which is
          // offset curLength.
          Array.Resize(ref data, data.Length + headerData.Length);
          Array.Copy(headerData, 0, data, curLength, headerData.Length);
          curLength = data.Length;

          // The whole file is read into memory; a missing path throws and ends in the generic
          // catch as ClientError.
          byte[] fileData = File.ReadAllBytes(f.FilePath);

          Array.Resize(ref data, data.Length + fileData.Length);
          Array.Copy(fileData, 0, data, curLength, fileData.Length);
          curLength = data.Length;

          // Each file is followed by a line break and the delimiter; the closing "--" is appended
          // after the loop.
          byte[] subJoin = utf8.GetBytes(Environment.NewLine + boundary);
          Array.Resize(ref data, data.Length + subJoin.Length);
          Array.Copy(subJoin, 0, data, curLength, subJoin.Length);
          curLength = data.Length;

        }

        // The last file already ends with the delimiter, so only "--" is needed to close it;
        // with no files the full closing delimiter follows the last text field.
        byte[] closing = utf8.GetBytes(files.Count > 0 ? "--" + Environment.NewLine : Environment.NewLine + boundary + "--" + Environment.NewLine);
        Array.Resize(ref data, data.Length + closing.Length);
        // curLength is not advanced here because nothing is appended after the closing bytes.
        Array.Copy(closing, 0, data, curLength, closing.Length);

        HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uBuild.Uri);

        request.KeepAlive = false;
        request.Method = "POST";
        // ContentLength is the byte length of the whole assembled body, including the file
        // contents.
        request.ContentLength = data.Length;
        // Nothing here sets SecurityProtocol, so this request uses whatever the process currently
        // has.
        request.ContentType = "multipart/form-data; boundary=" + boundary.Substring(2);

        Stream sWrite = request.GetRequestStream();
        sWrite.Write(data, 0, data.Length);
        sWrite.Close();

        HttpWebResponse hRes = (HttpWebResponse)request.GetResponse();

        Stream sRead = hRes.GetResponseStream();

        responseText = new StreamReader(sRead).ReadToEnd();

        sRead.Close();

        hRes.Close();
        response = ResponseCode.Success;
      }
      catch (WebException ex)
      {
        // Error parsing matches the first overload: the Type, Number and Description elements are
        // read in order.
        if (ex.Response != null)
        {
          Stream xStream = null;
          XmlReader xReader = null;
          try
          {
            xStream = ex.Response.GetResponseStream();
            xReader = XmlReader.Create(xStream);

            xReader.ReadToFollowing("Type");
            errorSource = xReader.ReadElementContentAsString();
            xReader.ReadToFollowing("Number");
            response = (ResponseCode)xReader.ReadElementContentAsInt();
            xReader.ReadToFollowing("Description");
            errorMessage = xReader.ReadElementContentAsString();
          }
          catch (XmlException)
          {
            response = ResponseCode.ApplicationError;
            errorSource = "Server";
            errorMessage = "Server error";
          }
          finally
          {
            xReader.Close();
            xStream.Close();
            ex.Response.Close();
          }
        }
        else
        {
          response = ResponseCode.ClientError;
          errorSource = "Client";
          errorMessage = ex.Message;
        }
      }
      catch (Exception ex)
      {
        response = ResponseCode.ClientError;
        errorSource = "Client";
        errorMessage = ex.Message;
      }

      return response;
    }

    #region Nested Types

    /// <summary>
    /// Describes one file part: the form field name, the file name reported to the server, the
    /// local path read from disk, and the part's Content-Type value.
    /// </summary>
    public struct FileUpload
    {
      public string FormName;
      public string FileName;
      public string FilePath;
      public string ContentType;
    }
    #endregion

    #endregion
  }
}

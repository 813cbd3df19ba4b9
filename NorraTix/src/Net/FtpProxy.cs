using System;
using System.Collections;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Serialization;
using Quatezo.Net;

using NorraTix.Net;

namespace NorraTix.Net
{
  /// <summary>Represents general proxy protocol and info to be used by some component.</summary>
  [Serializable]
  public class FtpProxy : IWebProxy, ISerializable
  {
    /// <summary>
    /// Only Ntlm is treated specially when building the proxy socket; every other value falls back
    /// to Basic authentication.
    /// </summary>
    private FtpProxyHttpConnectAuthMethod authMethod;
    private NetworkCredential credentials;
    private string host;
    private int port;
    /// <summary>
    /// Holds the bypass list, the local-bypass flag and the computed proxy address. The address is
    /// rebuilt from proxyType, host and port on every IsBypassed call, so it is never the source of
    /// truth.
    /// </summary>
    private readonly WebProxy proxy;
    private FtpProxyType proxyType;


    /// <summary>Initializes an instance of FTP proxy with no proxy server.</summary>
    public FtpProxy()
    {
      // Port starts at 21 until a constructor or the Port setter changes it.
      port = 21;
      proxy = new WebProxy();
    }

    /// <summary>Initializes an instance from serializable data.</summary>
    /// <param name="info">The SerializationInfo object.</param>
    /// <param name="context">The StreamingContext object.</param>
    public FtpProxy(SerializationInfo info, StreamingContext context)
    {
      port = 21;
      proxy = new WebProxy();
      // A null "userName" entry is how GetObjectData records that there were no credentials, so
      // none are created here.
      string username = info.GetString("userName");
      if (username != null)
        credentials = new NetworkCredential(username, info.GetString("password"), info.GetString("domain"));
      proxyType = (FtpProxyType)info.GetValue("type", typeof(FtpProxyType));
      authMethod = (FtpProxyHttpConnectAuthMethod)info.GetValue("authentication", typeof(FtpProxyHttpConnectAuthMethod));
      host = info.GetString("host");
      port = info.GetInt32("port");
      // This replaces the WebProxy created a few lines above. The bypass list and the local-bypass
      // flag therefore come from the serialized data, not from defaults.
      proxy = (WebProxy)info.GetValue("proxy", typeof(WebProxy));
    }

    /// <summary>Initializes an instance of FTP proxy with specified properties.</summary>
    /// <param name="proxyType">The proxy type.</param>
    /// <param name="host">The proxy host.</param>
    /// <param name="port">The proxy port.</param>
    public FtpProxy(FtpProxyType proxyType, string host, int port)
    {
      this.port = 21;
      proxy = new WebProxy();
      // Going through the property setters means the enum and port range checks run. For example,
      // passing port 0 or 70000 throws ArgumentOutOfRangeException here.
      ProxyType = proxyType;
      Server = host;
      Port = port;
    }

    /// <summary>Initializes an instance of FTP proxy with specified properties.</summary>
    /// <param name="proxyType">The proxy type.</param>
    /// <param name="host">The proxy host.</param>
    /// <param name="port">The proxy port.</param>
    /// <param name="credentials">The NetworkCredential to use.</param>
    public FtpProxy(FtpProxyType proxyType, string host, int port, NetworkCredential credentials)
    {
      this.port = 21;
      proxy = new WebProxy();
      ProxyType = proxyType;
      Server = host;
      Port = port;
      Credentials = credentials;
    }

    /// <summary>Initializes an instance of FTP proxy with specified properties.</summary>
    /// <param name="proxyType">The proxy type.</param>
    /// <param name="host">The proxy host.</param>
    /// <param name="port">The proxy port.</param>
    /// <param name="username">Name of the user.</param>
    public FtpProxy(FtpProxyType proxyType, string host, int port, string username)
    {
      this.port = 21;
      proxy = new WebProxy();
      ProxyType = proxyType;
      Server = host;
      Port = port;
      // A user name with an empty password. A password can still be set later through the Password
      // property.
      Credentials = new NetworkCredential(username, "");
    }

    /// <summary>Initializes an instance of FTP proxy with specified properties.</summary>
    /// <param name="proxyType">The proxy type.</param>
    /// <param name="host">The proxy host.</param>
    /// <param name="port">The proxy port.</param>
    /// <param name="bypassOnLocal">If true then bypass proxy for local URLs.</param>
    /// <param name="credentials">The NetworkCredential to use.</param>
    public FtpProxy(FtpProxyType proxyType, string host, int port, bool bypassOnLocal,
      NetworkCredential credentials)
    {
      this.port = 21;
      proxy = new WebProxy();
      ProxyType = proxyType;
      Server = host;
      Port = port;
      BypassProxyOnLocal = bypassOnLocal;
      Credentials = credentials;
    }

    /// <summary>Initializes an instance of FTP proxy with specified properties.</summary>
    /// <param name="proxyType">The proxy type.</param>
    /// <param name="authenticationMethod">The authentication method to use for HTTP CONNECT proxy.</param>
    /// <param name="host">The proxy host.</param>
    /// <param name="port">The proxy port.</param>
    /// <param name="bypassOnLocal">If true then bypass proxy for local URLs.</param>
    /// <param name="credentials">The NetworkCredential to use.</param>
    public FtpProxy(FtpProxyType proxyType, FtpProxyHttpConnectAuthMethod authenticationMethod, string host,
      int port, bool bypassOnLocal, NetworkCredential credentials)
    {
      this.port = 21;
      proxy = new WebProxy();
      ProxyType = proxyType;
      AuthenticationMethod = authenticationMethod;
      Server = host;
      Port = port;
      BypassProxyOnLocal = bypassOnLocal;
      Credentials = credentials;
    }

    /// <summary>Initializes an instance of FTP proxy with specified properties.</summary>
    /// <param name="proxyType">The proxy type.</param>
    /// <param name="host">The proxy host.</param>
    /// <param name="port">The proxy port.</param>
    /// <param name="bypassOnLocal">If true then bypass proxy for local URLs.</param>
    /// <param name="bypassList">The list of URLs to bypass proxy for.</param>
    /// <param name="credentials">The NetworkCredential to use.</param>
    public FtpProxy(FtpProxyType proxyType, string host, int port, bool bypassOnLocal, String[] bypassList,
      NetworkCredential credentials)
    {
      this.port = 21;
      proxy = new WebProxy();
      ProxyType = proxyType;
      Server = host;
      Port = port;
      BypassProxyOnLocal = bypassOnLocal;
      BypassList = bypassList;
      Credentials = credentials;
    }

    /// <summary>
    /// The copy shares the same NetworkCredential instance and bypass array reference. Changing
    /// UserName, Password or Domain on one object is visible through the other.
    /// </summary>
    internal FtpProxy Clone()
    {
      FtpProxy proxy = new FtpProxy();
      proxy.ProxyType = ProxyType;
      proxy.AuthenticationMethod = AuthenticationMethod;
      proxy.Server = Server;
      proxy.Port = Port;
      proxy.BypassProxyOnLocal = BypassProxyOnLocal;
      proxy.BypassList = BypassList;
      proxy.Credentials = Credentials;
      return proxy;
    }

    /// <summary>
    /// Builds a control socket tunnelled through this proxy. Site, User, Open and None all map to
    /// ProxyType.None here.
    /// </summary>
    internal INetworkSocket CreateSocket(DefaultSettings settings)
    {
      ProxyType type;
      switch (proxyType)
      {
        case FtpProxyType.Socks4:
          type = Quatezo.Net.ProxyType.Socks4;
          break;
        case FtpProxyType.Socks4A:
          type = Quatezo.Net.ProxyType.Socks4A;
          break;
        case FtpProxyType.Socks5:
          type = Quatezo.Net.ProxyType.Socks5;
          break;
        case FtpProxyType.HttpConnect:
          type = Quatezo.Net.ProxyType.HttpConnect;
          break;
        default:
          type = Quatezo.Net.ProxyType.None;
          break;
      }
      string username = null;
      string password = null;
      string domain = null;
      // Credentials are passed on only when a tunnelling proxy type is selected; otherwise all
      // three values stay null.
      if (type != Quatezo.Net.ProxyType.None && credentials != null)
      {
        username = credentials.UserName;
        password = credentials.Password;
        domain = credentials.Domain;
      }
      ProxyHttpConnectAuthMethod method = (this.authMethod == FtpProxyHttpConnectAuthMethod.Ntlm) 
        ? ProxyHttpConnectAuthMethod.Ntlm : ProxyHttpConnectAuthMethod.Basic;
      WebProxyEx webProxy = new WebProxyEx(type, method, host, port, username, password, domain);
      webProxy.ApplySettings(settings);
      INetworkSocketFactory source = webProxy;
      return source.CreateSocket();
    }


    #region ISerializable Members
    /// <summary>Populates a SerializationInfo with the data needed to serialize the target object.</summary>
    /// <param name="info">The SerializationInfo object to populate with data.</param>
    /// <param name="context">The StreamingContext structure representing the destination of the serialization stream.</param>
    public void GetObjectData(SerializationInfo info, StreamingContext context)
    {
      // When there are no credentials, "userName" is written as null so that the deserializing
      // constructor can tell it to skip them. Password and domain are then not written at all.
      if (credentials != null)
      {
        info.AddValue("userName", credentials.UserName);
        info.AddValue("password", credentials.Password);
        info.AddValue("domain", credentials.Domain);
      }
      else
        info.AddValue("userName", null);
      info.AddValue("type", proxyType);
      info.AddValue("authentication", authMethod);
      info.AddValue("host", host);
      info.AddValue("port", port);
      info.AddValue("proxy", proxy);
    }
    #endregion


    #region IWebProxy Members
    /// <summary>
    /// Returns the URI of the proxy when provided with the URI of the destination host for the request.
    /// </summary>
    /// <param name="destination">A URI which identifies the host requested by the client.</param>
    /// <returns>The URI of the proxy server.</returns>
    public Uri GetProxy(Uri destination)
    {
      if(destination == null)
        throw new ArgumentNullException("destination");

      // A bypassed destination is returned unchanged, which follows the IWebProxy convention for
      // "no proxy".
      if(IsBypassed(destination))
        return destination;
      
      return proxy.Address;
    }


    /// <summary>
    /// Indicates proxy usage for the requested host URI.
    /// </summary>
    /// <param name="host">The URI of the host requested by the client.</param>
    /// <returns>True, if proxy server is to be bypassed; otherwise false.</returns>
    public bool IsBypassed(Uri host)
    {
      if(host == null)
        throw new ArgumentNullException("host");

      // The address must be refreshed first, because ProxyType, Server and Port may have changed
      // since the last call.
      UpdateProxy();

      // A null address means ProxyType is None, so every host is bypassed.
      if(proxy.Address == null)
        return true;

      // When both the proxy and the target are loopback, only the local-bypass flag decides. The
      // regex bypass list is not consulted in that case.
      if(proxy.Address.IsLoopback && host.IsLoopback)
        return proxy.BypassProxyOnLocal;

      return proxy.IsBypassed(host);
    }


    /// <summary>Indicates proxy usage for the requested host.</summary>
    /// <param name="hostName">The host name of the host to check.</param>
    /// <param name="port">The port of the host to check.</param>
    /// <returns>True if proxy should be bypassed, otherwise false.</returns>
    public bool IsBypassed(string hostName, int port)
    {
      Uri host;
      IPEndPoint endPoint = HostNameValidator.CreateEndPoint(hostName, port);
      if(endPoint == null || endPoint.AddressFamily == AddressFamily.InterNetwork)
        host = new Uri("ftp://" + hostName + ":" + port);
      else
        host = new Uri("ftp://[" + hostName + "]:" + port);
      return IsBypassed(host);
    }


    /// <summary>
    /// Rebuilds proxy.Address from the current type, host and port. The scheme only serves to form
    /// a valid Uri for WebProxy.
    /// </summary>
    private void UpdateProxy()
    {
      string scheme;
      switch(proxyType)
      {
        case FtpProxyType.None:
          proxy.Address = null;
          return;

        case FtpProxyType.Socks4:
          scheme = "socks4";
          break;

        case FtpProxyType.Socks4A:
          scheme = "socks4a";
          break;

        case FtpProxyType.Socks5:
          scheme = "socks5";
          break;

        case FtpProxyType.HttpConnect:
          scheme = "http";
          break;

        // The FTP-level proxy types (Site, User, Open) use the ftp scheme.
        default:
          scheme = "ftp";
          break;
      }

      IPEndPoint endPoint = HostNameValidator.CreateEndPoint(host, port);
      if(endPoint == null || endPoint.AddressFamily == AddressFamily.InterNetwork)
        proxy.Address = new Uri(scheme + "://" + host + ":" + port);
      else
        proxy.Address = new Uri(scheme + "://[" + host + "]:" + port);
    }
    #endregion


    /// <summary>Returns a string that describes the proxy type, host and port.</summary>
    /// <returns>The description of the proxy.</returns>
    public override string ToString()
    {
      string name;
      switch(proxyType)
      {
        case FtpProxyType.None:
          return "NONE";

        case FtpProxyType.Socks4:
          name = "SOCKS4";
          break;

        case FtpProxyType.Socks4A:
          name = "SOCKS4A";
          break;

        case FtpProxyType.Socks5:
          name = "SOCKS5";
          break;

        case FtpProxyType.HttpConnect:
          name = "HTTP CONNECT";
          break;

        case FtpProxyType.Site:
          name = "FTP SITE";
          break;

        case FtpProxyType.User:
          name = "FTP USER";
          break;

        case FtpProxyType.Open:
          name = "FTP OPEN";
          break;

        default:
          name = "UNKNOWN";
          break;
      }
      return string.Format("{0} {1}:{2}", name, host, port);
    }


    /// <summary>Gets the proxy authentication method for HTTP CONNECT proxy.</summary>
    /// <value>The authentication method.</value>
    public FtpProxyHttpConnectAuthMethod AuthenticationMethod
    {
      get
      {
        return authMethod;
      }

      set
      {
        // Enum.IsDefined rejects numeric casts that do not name a member, for example
        // (FtpProxyHttpConnectAuthMethod)99.
        if(!Enum.IsDefined(typeof (FtpProxyHttpConnectAuthMethod), value))
          throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
        authMethod = value;
      }
    }


    ///<summary>
    ///Gets an ArrayList that contains the regular expression strings that are matched against the IP
    ///addresses used to bypass a proxy.
    ///</summary>
    public ArrayList BypassArrayList
    {
      get
      {
        return proxy.BypassArrayList;
      }
    }

    ///<summary>
    ///Gets or sets an array of strings containing the regular expressions that are matched
    ///against the IP addresses used to bypass a proxy.
    ///</summary>
    public string[] BypassList
    {
      get
      {
        return proxy.BypassList;
      }

      set
      {
        // A null list is rejected. To clear bypass entries, pass an empty array instead.
        if(value == null)
          throw new ArgumentNullException("value");
        proxy.BypassList = value;
      }
    }


    /// <summary>Gets or sets a Boolean value that specifies whether the FtpWebRequest instance
    /// bypasses a proxy server for local addresses.</summary>
    public bool BypassProxyOnLocal
    {
      get
      {
        return proxy.BypassProxyOnLocal;
      }

      set
      {
        proxy.BypassProxyOnLocal = value;
      }
    }


    /// <summary>Gets or sets the credential to associate with HTTP CONNECT proxy with.</summary>
    /// <value>The <see cref="NetworkCredential"/>.</value>
    public ICredentials Credentials
    {
      get
      {
        return credentials;
      }

      set
      {
        // Only NetworkCredential is accepted, because user name, password and domain are read from
        // it directly. Null clears the credentials.
        if(value != null && !(value is NetworkCredential))
          throw new NotSupportedException("Unsupported credential type.");
        credentials = (NetworkCredential)value;
      }
    }


    /// <summary>Gets or sets the proxy server.</summary>
    /// <value>The proxy server.</value>
    public string Server
    {
      get
      {
        return host;
      }

      set
      {
        host = value;
      }
    }


    /// <summary>Gets the password associated with the credentials.</summary>
    public string Password
    {
      get
      {
        if(credentials == null)
          return null;
        return credentials.Password;
      }

      // Setting Password, UserName or Domain creates an empty NetworkCredential on demand. Setting
      // any one of them therefore turns off the "no credentials" state.
      set
      {
        if(credentials == null)
          credentials = new NetworkCredential();
        credentials.Password = value;
      }
    }


    /// <summary>Gets or sets the proxy port.</summary>
    /// <value>The proxy port.</value>
    public int Port
    {
      get
      {
        return port;
      }

      set
      {
        // The valid range is 1 to 65535. Port 0 is rejected.
        if(value < 1 || value > 65535)
          throw new ArgumentOutOfRangeException("value", value, "Port is out of range of valid values.");
        port = value;
      }
    }


    /// <summary>Gets or sets the FTP proxy type.</summary>
    /// <value>The type.</value>
    public FtpProxyType ProxyType
    {
      get
      {
        return proxyType;
      }

      set
      {
        if(!Enum.IsDefined(typeof (FtpProxyType), value))
          throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
        proxyType = value;
      }
    }


    /// <summary>Gets the user name associated with the credentials.</summary>
    public string UserName
    {
      get
      {
        if(credentials == null)
          return null;
        return credentials.UserName;
      }

      set
      {
        if(credentials == null)
          credentials = new NetworkCredential();
        credentials.UserName = value;
      }
    }


    /// <summary>Gets the domain or computer name that verifies the credentials.</summary>
    public string Domain
    {
      get
      {
        if(credentials == null)
          return null;
        return credentials.Domain;
      }

      set
      {
        if(credentials == null)
          credentials = new NetworkCredential();
        credentials.Domain = value;
      }
    }
  }
}

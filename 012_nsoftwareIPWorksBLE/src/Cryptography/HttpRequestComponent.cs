/*
 * Implements an HTTP client that builds requests from URL, header, cookie and credential settings,
 * sends them over HTTP/1.x, HTTP/2, HTTP/3 or the platform HttpWebRequest, and turns the reply
 * into status, headers, cookies and body data. A verb method stores the URL through SetUrl and
 * calls ExecuteAction. ExecuteRequest then loops once per attempt: it clears per-attempt state,
 * rebuilds authorization, dispatches on HttpVersion to a Send method, and repeats the request
 * after a redirect or an authentication challenge. Incoming bytes arrive through FireDataIn
 * (HTTP/1.x) or HandleProtocolEvent (HTTP/2 framing). Both drive a small state machine: bgs tracks
 * the response phase, bgt the body framing and T whether the body goes to memory or a file.
 * Settings and per-request results share the same fields, so GetThreadCulture, ResetRequestState,
 * ResetState and the finally block of ExecuteRequest decide what survives between requests, and XD
 * maps named configuration settings onto those fields.
 */
using System;
using System.Reflection;

namespace nsoftware.IPWorksBLE.Cryptography {
  partial class HttpRequestComponent:HttpComponentBase {
    /// <summary>
    /// Restores every field to its default: counters at zero, flags off except the ones set true
    /// here, empty header and credential strings, port 80 with the http scheme, new cookie and
    /// header lists, new buffers and digest authenticators, and a URL encoder configured with
    /// '&amp;' as a separator. Reset calls it. Order matters: the Http2Connection is created before
    /// ResetRequestState runs because that method calls bic.TF(). biz is created only afterwards,
    /// which works because ResetRequestState checks biz for null.
    /// </summary>
    public void GetThreadCulture() {
      bgr = 0;
      bgs = 0;
      bgt = 0;
      T = 0;
      n = 0;
      bgu = 0;
      bgv = 0;
      u = false;
      this.O = false;
      l = true;
      V = false;
      A = false;
      bgw = false;
      bgy = false;
      bha = "";
      bhb = "";
      bhc = "";
      bhd = "";
      bhe = null;
      this.Q = false;
      I = true;
      B = false;
      bhf = false;
      bhg = 0;
      this.g = "";
      bhh = "";
      d = "";
      this.h = "";
      bhi = "";
      bhj = "gzip, deflate";
      bhk = "";
      q = "";
      bhl = "";
      bhm = "";
      bhn = "";
      bho = "";
      M = "1.1";
      bhp = "IPWorks HTTP Component - www.httpcomponents.example";
      this.D = false;
      bhr = false;
      bhs = false;
      e = false;
      bht = 0;
      bhu = "";
      bhv = "";
      bhw = "NTLM";
      bhx = "";
      bhy = false;
      bhz = true;
      X = false;
      K = false;
      C = false;
      // bia answers server digest challenges and bib answers proxy digest challenges.
      // ProcessHeader feeds WWW-Authenticate to bia and Proxy-Authenticate to bib, so the two
      // nonce states never mix.
      bia = new DigestAuthenticator();
      bib = new DigestAuthenticator();
      // bid is the port of the current URL and v is the default port that ResetRequestState and an
      // empty URL fall back to. ApplyUrl switches v to 443 when a URL starts with the HTTPS scheme
      // name, so both start at 80 here.
      bid = 80;
      v = 80;
      bie = "http";
      bif = EmptyBytes.h;
      big = "";
      bih = "";
      ft = "";
      ff = "";
      fr = "";
      fS = "";
      H = 0;
      bii = null;
      bij = null;
      bik = new ObjectList();
      this.fg = "";
      bil = new ByteBuffer();
      bim = new ByteBuffer();
      bio = new ProxyConfigReader();
      // A value of -1 means no limit. AddCookie compares biq with the cookie count
      // (MaxHTTPCookies) and StoreResponseHeader compares bir with the stored header count
      // (MaxHeaders).
      biq = -1;
      bir = -1;
      bis = new ObjectList();
      bit.H();
      biu = false;
      // biv is the redirect budget per action (MaxRedirectAttempts): ExecuteRequest copies it and
      // HandleRedirect follows only while the copy is above zero. biw is the chunked-upload buffer
      // size (ChunkSize), and the same number is used as the maximum line length.
      biv = 20;
      biw = 16384;
      SetMaxLineLength(16384);
      fw = "HTTP";
      fd = "HTTPS";
      bix = false;
      biy = false;
      fh = "";
      bhe = new UrlEncoder(null, crr);
      bhe.r(3);
      bhe.Y('&', true);
      // The HTTP/2 connection object is created only once and is kept across later resets, because
      // this line checks for null first.
      if (this.bic == null) { this.bic = new Http2Connection(this); }
      SetReadEnabled(false);
      blj = 80;
      ResetRequestState();
      this.biz = new KerberosLogForwarder(bip, crr, this);
      // LogLevel starts at 1, so LogEvent messages (level 1) fire while LogVerbose (level 2) and
      // LogTrace (level 3) are filtered out by LogAtLevel.
      bja = 1;
      bjb = 0;
    }

    ///<summary>
    /// Resets the component to its initial state.
    ///</summary>
    public override void Reset() {
      GetThreadCulture();
    }

    ///<summary>
    /// Processes events from the internal connection.
    ///</summary>
    public override void WaitRemaining() {
      // When bic.i() is true, bic.TH() runs before anything else. With HttpVersion 3.0 the
      // Http3Connection in F is pumped instead of the base loop; every other version falls through
      // to the base WaitRemaining.
      if(bic.i()) bic.TH();
      if(this.M.Equals("3.0")) {
        this.F.d();
      } else {
      base.WaitRemaining();
      }
    }

    ///<summary>
    /// Closes the component.
    ///</summary>
    public override void XU(bool disposing) {
      // Helpers are released before the base: the URL encoder, then the Kerberos forwarder
      // (detached before it is disposed), then the HTTP/2 and HTTP/3 connections. Each step checks
      // for null because F exists only after HttpVersion was set to 3.0.
      if (bhe != null) {
        bhe.Dispose();
      }
      if (biz != null)
      {
        biz.Detach();
        biz.Dispose();
      }
      if (this.bic != null) this.bic.V();
      if(this.F != null) this.F.w();
      base.XU(disposing);
    }

    ///<summary>
    /// Indicates whether the connection should remain open after the server's HTTP response.
    ///</summary>
    public override void SetTcpKeepAlive(bool keepAlive) {
      // KeepAlive decides the Connection header and whether ExecuteRequest closes the socket, so
      // changing it on a live connection is refused with error 143.
      if (IsConnected()) {
        throw (new BleException(143, "KeepAlive cannot be set while connected."));
      }
      this.u = keepAlive;
    }

    ///<summary>
    /// Indicates whether the connection should remain open after the server's HTTP response.
    ///</summary>
    public override bool GetTcpKeepAlive() {
      return u;
    }

    ///<summary>
    /// The byte range requested from the server.
    ///</summary>
    public virtual void SetRange(string range) {
      // Null is stored as an empty string. A non-empty range adds "Range: bytes=<range>" for HTTP
      // 1.1 and 2.0, and CheckResponseStatus then insists on status 206. For example, "0-99" is
      // sent as "Range: bytes=0-99".
      big = (range != null ? range : "");
    }

    ///<summary>
    /// The byte range requested from the server.
    ///</summary>
    public virtual string GetNtlmLog() {
      // Returns the Range value stored by SetRange, as an empty string when none is set.
      return big;
    }

    ///<summary>
    /// The authorization string to be sent to the server in an HTTP "Authorization" line.
    ///</summary>
    ///
    public string GetThreadUICulture() {
      return this.h;
    }

    ///<summary>
    /// The authorization string to be sent to the server in an HTTP "Authorization" line.
    ///</summary>
    ///
    public void SetAuthorizationString(string authorization) {
      // Stores h as given, without touching AuthScheme. When CalculateAuthorization is on,
      // BuildAuthorization recomputes h before each attempt for schemes 0, 1, 4 and 5, so a value
      // set here is sent unchanged only under other schemes.
      this.h = authorization;
    }

    ///<summary>
    /// This method sends an HTTP DELETE request with the given URL to the designated HTTP server.
    ///</summary>
    public virtual void SetTls13KeyShareGroups(string url) {
      // ExecuteRequest maps action 6 to a DELETE request without a body.
      SetUrl(url);
      ExecuteAction(6);
    }

    ///<summary>
    /// This method sends an HTTP GET request to the designated HTTP server.
    ///</summary>
    public virtual void GetUrl(string url) {
      // Action 1 is sent as GET. CheckResponseStatus also forces action 1 after a 303, so
      // redirects continue as GET.
      SetUrl(url);
      ExecuteAction(1);
    }

    ///<summary>
    /// This method sends an HTTP HEAD request to the designated HTTP server.
    ///</summary>
    public virtual void SetTls12Groups(string url) {
      // Action 3 is sent as HEAD. ReadResponse stops waiting as soon as the body phase begins for
      // this action, since no body follows.
      SetUrl(url);
      ExecuteAction(3);
    }

    public override void Interrupt() {
      // bhr is polled by CheckAbort, which aborts an in-flight HttpWebRequest on the platform
      // path. SendHttp1Request clears bhr before each platform request, so an interrupt only
      // affects the request that is running.
      bhr = true;
      base.Interrupt();
    }

    /// 
    /// <summary>
    /// This method sends an HTTP POST request to the designated HTTP server.
    /// </summary>
    /// 
    public virtual void PostUrl(string url) {
      // Action 2 is sent as POST with a body. ShouldSendBody may hold the body back during an
      // authentication handshake.
      this.SetUrl(url);
      this.ExecuteAction(2);
    }

    /// 
    /// <summary>
    /// This method sends an HTTP PUT request to the designated HTTP server.
    /// </summary>
    /// 
    public virtual void PutUrl(string url) {
      // Action 5 is sent as PUT with a body, following the same upload rules as POST.
      this.SetUrl(url);
      this.ExecuteAction(5);
    }

    /// 
    /// <summary>
    /// Clears the request settings.
    /// </summary>
    /// 
    public virtual void GetTls12Groups() {
      // Action 4 sends nothing: ExecuteRequest calls GetConnectionTimeout, which runs
      // ResetRequestState, and returns before any request is built.
      this.ExecuteAction(4);
    }

    /// <summary>
    /// Linear search that compares with Cookie.Equals. It returns -1 when no stored cookie matches,
    /// which AddCookie uses to choose between replacing and appending.
    /// </summary>
    public int FindCookieIndex(Cookie cookie) {
      for (int index = 0; index < bik.Count; index++) {
        if (cookie.Equals(bik[index])) {
          return index;
        }
      }
      return -1;
    }

    /// <summary>
    /// Rebuilds the cookie list, keeping only cookies whose N() call returns true. It does nothing
    /// when DontClearCookiesOnUrlChange (X) is set or the list is empty. ApplyUrl calls it when a
    /// new, non-redirect URL changes the host or the port.
    /// </summary>
    public void GetSynchronizeEvents() {
      if (X || bik.Count == 0) return;
      ObjectList kept = new ObjectList();
      for (int index = 0; index < bik.Count; index++) {
        Cookie cookie = (Cookie)bik[index];
        if (cookie.N()) {
          kept.Add(cookie);
        }
      }
      this.bik = kept;
    }

    public virtual void SetUploadStream(IDataStream stream) {
      this.b(stream);
      // A non-null upload stream clears the attached file name blf. All send paths prefer base.P
      // and use blf only when no stream is set.
      if (stream != null) blf = "";
    }

    public virtual void PostStream(IDataStream stream) {
      this.i(stream);
      // A non-null stream also clears base.X, the path used for file output and GetAppendOffset.
      if (stream != null) base.X = "";
    }

    /// <summary>
    /// Resolves the system proxy for one scheme into firewallSettings. Switching from a previously
    /// stored scheme to an empty one first clears the request state through GetConnectionTimeout.
    /// With FallBackToHttpProxy (s), an https lookup that finds no host is retried as http. When
    /// EmptyBytes.N() and TcpConnection2.IsCfAvailable() both hold, a host and port from
    /// TcpConnection2.GetMacProxy for the full URL override the lookup, but only when both are
    /// present. The final type is 0 whenever the host is empty or the port is 0, whatever the
    /// scheme.
    /// </summary>
    private void ReadProxySettings(string scheme) {
      if (ff.Length != 0 && scheme.Length == 0) GetConnectionTimeout();
      this.ff = scheme;
      if (firewallSettings == null) firewallSettings = new FirewallSettings();
      string proxyHost = GetProxyHost(scheme);
      if (s && DataUtil.hZ(proxyHost) && scheme.Equals("https")) {
        scheme = "http";
        proxyHost = GetProxyHost(scheme);
      }
      this.firewallSettings.k(proxyHost);
      this.firewallSettings.N(GetProxyPort(scheme));
      if (EmptyBytes.N())
      {
        if (TcpConnection2.IsCfAvailable())
        {
          string macHost = "";
          int macPort = -1;
          TcpConnection2.GetMacProxy(bha, ref macHost, ref macPort);
          if (macHost.Length > 0 && macPort > -1)
          {
            firewallSettings.k(macHost);
            firewallSettings.N(macPort);
          }
        }
      }

      string host = this.firewallSettings.k();
      int port = this.firewallSettings.N();

      if (host.Length == 0 || port == 0) {
        this.firewallSettings.A(0);
      } else if (scheme.Equals("http")) {
        this.firewallSettings.A(7);
      } else if (scheme.Equals("https")) {
        this.firewallSettings.A(1);
      } else if (scheme.Equals("socks")) {
        this.firewallSettings.A(3);
      } else {
        this.firewallSettings.A(0);
      }
    }

    private string GetProxyHost(string scheme) {
      if (!ProxyConfigReader.vh(this.raiseProxyReadErrors)) return "";
      Tokenizer tokens = new Tokenizer(ProxyConfigReader.vv(this.raiseProxyReadErrors), ";");
      while (tokens.w()) {
        string entry = tokens.Y();
        int start = entry.IndexOf("=", StringComparison.Ordinal);
        if (start < 0) {
          start = entry.IndexOf("://", StringComparison.Ordinal);
          if (start >= 0) { start += 2; }
        }
        int colon = entry.LastIndexOf(":", StringComparison.Ordinal);
        if (start < 0) {
          if (colon > -1 && !scheme.Equals("socks")) {
            return DataUtil.vv(entry, 0, colon);
          } 
        } else {
          if (colon > -1 && entry.StartsWith(scheme + "=", StringComparison.Ordinal)) {
            return DataUtil.vv(entry, start + 1, colon);
          }
          if (colon > 0 && entry.StartsWith(scheme + "://", StringComparison.Ordinal)) {
            return DataUtil.vv(entry, start + 1, colon);
          }
        }

      }
      return "";
    }

    /// <summary>
    /// Uses the same entry matching as GetProxyHost but returns the number after the last colon. It
    /// never inspects the "://" prefix, so any entry without '=' matches every non-socks scheme. A
    /// non-numeric port throws from Int32.Parse. When nothing matches it returns 0, which
    /// ReadProxySettings treats as no proxy. For example, "https=p:8443" with scheme https gives
    /// 8443.
    /// </summary>
    private int GetProxyPort(string scheme) {
      if (!ProxyConfigReader.vh(this.raiseProxyReadErrors)) return 0;
      Tokenizer tokens = new Tokenizer(ProxyConfigReader.vv(this.raiseProxyReadErrors), ";");
      int port = 0x0;
      while (tokens.w()) {
        string entry = tokens.Y();
        int equals = entry.IndexOf("=", StringComparison.Ordinal);
        int colon = entry.LastIndexOf(":", StringComparison.Ordinal);
        if (colon > -1) {
          if ((equals < 0 && !scheme.Equals("socks")) || entry.StartsWith(scheme + "=", StringComparison.Ordinal)) {
            return Int32.Parse(DataUtil.JJ(entry, colon + 1).Trim());
          }
        }
      }
      return port;
    }

    /// 
    /// <summary>
    /// Reads the system proxy settings for the given scheme.
    /// </summary>
    /// 
    public void ConnectViaProxy(string scheme) {
      // When no proxy was found for the scheme, the socks lookup is tried and its result stays in
      // firewallSettings. When an http or https proxy was found, its host and port are copied into
      // ProxyServer and ProxyPort on bio and the firewall type is cleared. PrepareConnection then
      // connects to that server as an HTTP proxy instead of tunnelling.
      ReadProxySettings(scheme);
      if (this.firewallSettings.A() == 0) {
        ReadProxySettings("socks");
      } else if (scheme.Equals("http") || scheme.Equals("https")) {
        bio.l(this.firewallSettings.k());
        bio.e(this.firewallSettings.N());
        this.firewallSettings.A(0);
      }
    }

    private void PrepareConnection(string method) {
      // A URL without a host cannot be sent, so this fails before any proxy or socket work.
      if (bhc.Length == 0) {
        throw (new BleException(152, "No server specified in URL."));
      }
      // The scheme must match fw or fd through DataUtil.Jk. When ((EmptyBytes)this).A() matches
      // the literal tested here, even fw is rejected, which leaves fd as the only accepted scheme.
      if (DataUtil.Jk(((EmptyBytes)this).A(), "IPWorksSSL") || !DataUtil.Jk(bhb, fw)) {
        if (!DataUtil.Jk(bhb, fd)) {
          throw (new BleException(153, "Specified URLScheme (" + bhb + ") is invalid."));
        }
      }
      string message = "Sending Request: " + method + " (HTTP " + M + ") to " + this.GetFullUrl();
      string proxyInfo = "";
      string autoProxy = "";
      if ((bio.N() || firewallSettings.w()) && OA) { 
        AdvertisementEncoder autoProxyLog = new AdvertisementEncoder();
        autoProxy = ProxyConfigReader.S(bha, autoProxyLog);
        string[] logLines = DataUtil.G(autoProxyLog.N(),"\r\n");
        for (int index = 0; index < logLines.Length; index++) LogVerbose(logLines[index], "Info");
        if (autoProxy.Length > 0) {
          string[] entries = DataUtil.G(autoProxy,";");
          int colon = entries[0].LastIndexOf(":", StringComparison.Ordinal);
          firewallSettings.N(Int32.Parse(entries[0].Substring(colon + 1)));
          if (entries[0].StartsWith("https://", StringComparison.Ordinal))
          {
            int prefixLength = "https://".Length;
            firewallSettings.k(entries[0].Substring(prefixLength, colon - prefixLength));
            firewallSettings.A(1);
          }
          else if (entries[0].StartsWith("PROXY ", StringComparison.Ordinal))
          {
            int prefixLength = "PROXY ".Length;
            firewallSettings.k(entries[0].Substring(prefixLength, colon - prefixLength));
            firewallSettings.A(1);
          }
          else if (entries[0].StartsWith("SOCKS ", StringComparison.Ordinal))
          {
            int prefixLength = "SOCKS ".Length;
            firewallSettings.k(entries[0].Substring(prefixLength, colon - prefixLength));
            firewallSettings.A(3);
          }
          else
          {
            firewallSettings.k(entries[0].Substring(0, colon));
            firewallSettings.A(3);
          }
          firewallSettings.w(true);
        }
      }
      // When there is no auto-config result and bio.N() is set, the system proxy is read through
      // ConnectViaProxy, unless ProxyConfigReader.S(host, port, scheme) returns true. In that case
      // any firewall type and ProxyServer value are cleared, so the request goes direct.
      if (autoProxy.Length == 0 && bio.N()) {
        if (!ProxyConfigReader.S(bhc, bid, bhb)) {
          this.ConnectViaProxy(bhb);
        } else {
          if (firewallSettings != null) firewallSettings.A(0);
          if (bio.j().Length > 0) bio.l("");
        }
      }
      // The proxy exception list decides bypass. It switches off both firewallSettings and bio,
      // and every later proxy decision in this method also tests !bypass.
      bool bypass = ProxyConfigReader.G(this.GetProxyExceptions(), bhc, bid, bhb);
      if (this.firewallSettings != null)
      {
        this.firewallSettings.e(!bypass);
      }

      if (this.bio != null)
      {
        this.bio.k(!bypass);
      }
      // An HTTP proxy (ProxyServer set and bio.u(...) not 3) becomes the socket endpoint and the
      // firewall tunnel is cleared, so BuildRequestText writes an absolute URI in the request
      // line. Otherwise the socket connects straight to the URL host and port. The log shows the
      // proxy password only as 'x' characters.
      if (this.bio.j().Length > 0 && this.bio.u(DataUtil.Jk(this.bhb, fd)) != 3 && !bypass)
      {
        this.firewallSettings.A(0);
        SetRemoteHost(this.bio.j());
        SetRemotePort(this.bio.k());
        proxyInfo = " via proxy server '" + this.bio.j() + ":" + this.bio.k().ToString() +
          "' with credentials '" + this.bio.Y() + "\\" + MaskPassword(this.bio.q()) + "' (" + this.bio.H() + ")";
      }
      else
      {
        SetRemoteHost(this.bhc);
        SetRemotePort(this.bid);
      }

      if (!DataUtil.hZ(this.bhp)) {
        this.firewallSettings.H(this.bhp);
      }

      // The proxy type starts from the URL scheme: 3 for fw and 1 for fd. When a proxy server is
      // set, the switch below may replace it. BuildRequestText reads this type back to decide
      // whether the port is the default one.
      if (DataUtil.Jk(this.bhb, fw)) {
        this.SetProxyType(3);
      } else if (DataUtil.Jk(this.bhb, fd)) {
        this.SetProxyType(1);
      } else {
        throw(new BleException(153, "Specified URLScheme is invalid."));
      }

      // bio.u(...) returning 3 selects a tunnel through firewallSettings. ProxyAuthScheme picks
      // the firewall type (scheme 1 also passes the URL path through M(...)), and the proxy
      // server, port, user and password are copied over, so the tunnel authenticates with the
      // proxy credentials.
      if (this.bio.j().Length > 0 && !bypass) {
        switch (this.bio.u(DataUtil.Jk(this.bhb, fd))) {
          case 1:
            SetProxyType(1);
            break;
          case 2:
            SetProxyType(3);
            break;
          case 3:
            switch (this.bio.G()) {
              case 0:
              case 3:
                this.firewallSettings.A(1);
                break;
              case 1:
                this.firewallSettings.A(8);
                this.firewallSettings.M(this.GetUrlPathAndQuery());
                break;
              case 4:
                this.firewallSettings.A(4);
                break;
              case 5:
                this.firewallSettings.A(5);
                break;
            }
            this.firewallSettings.k(this.bio.j());
            this.firewallSettings.N(this.bio.k());
            this.firewallSettings.q(this.bio.Y());
            this.firewallSettings.S(this.bio.q());
            break;
        }
      }

      // When a firewall tunnel is active, the log line reports the tunnel endpoint, replacing the
      // HTTP proxy text built above.
      if (this.firewallSettings.A() != 0 && !bypass) {
        proxyInfo = " via proxy server '" + this.firewallSettings.k() +
            ":" + this.firewallSettings.N().ToString() +
            "' with credentials '" + this.firewallSettings.q() + "\\" +  MaskPassword(this.firewallSettings.S()) + "' (" + this.bio.H() + ")";
      }
      this.LogInfo(message + proxyInfo);
    }

    /// 
    /// <summary>
    /// Builds the request line and headers for the given method.
    /// </summary>
    /// 
    public virtual string BuildRequestHeaders(string method) {
      // Always includes the request line, for HTTP/1.x sockets. BuildHttp2Headers and
      // SendPlatformRequest call BuildRequestText with false instead, because they supply the
      // method and path themselves.
      return this.BuildRequestText(method,true);
    }

    public virtual string BuildRequestText(string method,bool includeRequestLine) {
      this.fS = method;
      // defaultPort means the port can be left out. The default is 80 when the proxy type is 3
      // (set for the plain scheme in PrepareConnection) and 443 otherwise. For example, https on
      // port 8443 produces "Host: host:8443", and https on 443 produces "Host: host".
      bool defaultPort = (bid == 80);
      if (!(GetProxyType() == 3)) {
        defaultPort = (bid == 443);
      }
      JsonWriter text = new JsonWriter();
      if (includeRequestLine) {
        text.IX(method + " ");
        bool bypass = ProxyConfigReader.G(this.GetProxyExceptions(), bhc, bid, bhb);
        if (this.bio.j().Length > 0 && this.bio.u(DataUtil.Jk(this.bhb, fd)) != 3 && !bypass) {
          text.IX(this.bhb + "://" + this.bhc);
          if (!defaultPort) {
            text.IX(":" + bid.ToString());
          }
        }
        // With AbsoluteURI (biu) the full stored URL bha is written instead of the path bhd. The
        // generated Host header is also skipped below.
        if (biu) {
          text.IX(this.bha);
        } else {
          text.IX(this.bhd);
        }
        // bhq (NegotiatedHTTPVersion) takes priority when it is non-empty. After an HTTP/2
        // fallback SendHttp2Request sets it to "1.1", so this line then reads HTTP/1.1 even though
        // HttpVersion is still 2.0.
        text.IX(" HTTP/" + (DataUtil.hZ(this.bhq) ? M : this.bhq) + "\r\n");
      }

      // A Host header supplied in OtherHeaders suppresses the generated one, but only when it is
      // the first line there: the first five characters of bhn are compared with "host:" through
      // DataUtil.Jk.
      string hostPrefix = this.bhn.Length > 4 ? DataUtil.vv(this.bhn, 0, 5) : "";
      if (!DataUtil.Jk(hostPrefix, "host:") && !biu) {
        text.IX("Host: " + this.bhc);
        if (!defaultPort) {
          text.IX(":" + this.bid.ToString());
        } 
        text.IX("\r\n");
      }
      if (this.h.Length > 0) {
        text.IX("Authorization: " + this.h + "\r\n");
      }
      if (bio.e().Length > 0) {
        text.IX("Proxy-Authorization: " + this.bio.e() + "\r\n");
      }
      if (this.bhi.Length > 0) {
        text.IX("Accept: " + this.bhi + "\r\n");
      }
      // Accept-Encoding is advertised only when AllowHTTPCompression (l) is on. ProcessHeader
      // checks the same flag before it reacts to Content-Encoding.
      if (l && this.bhj.Length > 0) {
        text.IX("Accept-Encoding: " + this.bhj + "\r\n");
      }
      if (this.bhk.Length > 0) {
        text.IX("From: " + this.bhk + "\r\n");
      }
      if (this.bhp.Length > 0) {
        text.IX("User-Agent: " + this.bhp + "\r\n");
      }
      if (this.q.Length > 0) {
        text.IX("If-Modified-Since: " + this.q + "\r\n");
      }
      if (this.bhl.Length > 0) {
        text.IX("Referer: " + this.bhl + "\r\n");
      }
      if (this.bhm.Length > 0) {
        text.IX("Pragma: " + this.bhm + "\r\n");
      }
      // Range is sent only for versions 1.1 and 2.0. "Connection: close" is added unless KeepAlive
      // (u) is on, O is set (NTLM and Negotiate schemes, or after an authentication challenge,
      // because those handshakes need one connection) or an HTTP proxy server is configured. For
      // 1.0 the logic is reversed and Keep-Alive must be requested explicitly.
      if (M.Equals("1.1") || M.Equals("2.0")) {
        if (this.big.Length > 0) {
          text.IX("Range: bytes=" + big + "\r\n");
        }
        if (!u && !this.O && this.bio.j().Length == 0) {
          text.IX("Connection: close\r\n");
        }
      } else if (M.Equals("1.0")) {
        if (u) text.IX("Connection: Keep-Alive\r\n");
      }
      // A raw HttpCookies string (fg) takes priority over the stored cookie list and is used once:
      // it is cleared after being written, so the next attempt sends the stored cookies instead.
      // Stored cookies are joined with "; " on a single Cookie line.
      if (this.fg.Length > 0) {
          text.IX("Cookie: ").IX(this.fg).IX("\r\n");
          this.fg = "";
      } else if (this.bik.Count > 0) {
        text.IX("Cookie: ").IX(this.GetCookie(0).ToString());
        for(int count = this.bik.Count, index = 1; index < count; index++)
        {
          text.IX("; ").IX(this.GetCookie(index).ToString());
        }
        text.IX("\r\n");
      }

      this.AppendExtraHeaders(text);

      // A body is assumed when there is post data, an upload stream or an attached file, and for
      // POST and PUT even when all of these are empty. GET, HEAD and DELETE never get body
      // headers, even when data is present.
      bool hasBody;
      if ((this.bif == null || this.bif.Length == 0) && base.P == null && (blf == null || blf.Length <= 0)) {
        hasBody = bgr == 2 || bgr == 5;
      } else {
        hasBody = true;
      }
      if (hasBody) {
        if (bgr != 1 && bgr != 3 && bgr != 6) {
          // When ShouldSendBody declines, "Content-Length: 0" is sent and the body is held for the
          // authenticated retry.
          if (!ShouldSendBody()) {
            text.IX("Content-Length: 0\r\n");
          } else {
            if (this.bih.Length > 0) {
              text.IX("Content-Type: " + bih + "\r\n");
            }

            // A chunked upload omits Content-Length. A compressed, non-chunked upload declares the
            // compressed length, which may run the compression now through GetCompressedStream.
            // The result is cached, so the send step reuses it.
            if (this.V) {
              if (bit.l()) {
                text.IX("Content-encoding: gzip\r\n");
              }
              text.IX("Transfer-Encoding: chunked\r\n");
            } else {
              if (bit.l()) {
                text.IX("Content-encoding: gzip\r\n");
                text.IX("Content-Length: " + GetCompressedLength().ToString() + "\r\n");
              }
              else {
                // The declared length is the post-data byte count plus base.GetNtlmLog().
                // SendHttp1Request computes its upload size the same way, so the header and the
                // bytes sent agree.
                text.IX("Content-Length: " + (bif.Length + base.GetNtlmLog()).ToString() + "\r\n");
              }
            }
          }
        }
      }

      // OtherHeaders are appended as stored, after every generated header and before the
      // terminating blank line.
      if (this.bhn.Length > 0) {
        text.IX(bhn);
      }

      text.IX("\r\n");

      return text.Y();
    }

    /// <summary>
    /// Decides whether this attempt carries the body. The answer is always yes when
    /// PostDataAfterNegotiate (bhz) is off or the platform client is used. Under Digest (scheme 1)
    /// the body waits for the retry (bht &gt; 0), unless ReuseDigest already has an authorization
    /// value. Under NTLM and Negotiate (4, 5) it waits until a challenge token bhx is held;
    /// Negotiate may also send when BuildAuthorization set biy. Every other scheme sends the body
    /// immediately.
    /// </summary>
    private bool ShouldSendBody()
    {
      if (!this.bhz) return true;
      if (D) return true;
      switch (base.Q)
      {
        case 1:
          return bht > 0 || (C && this.h.Length > 0);
        case 4:
        case 5:
          if (base.Q == 5 && this.biy) return true;
          return this.bhx != null && this.bhx.Length > 0;
      }
      return true;
    }

    /// <summary>
    /// Returns headers with the values of the fields named in SecureHeaderFields (comma-separated)
    /// replaced by "******". The request line is recognised when the first CRLF comes before the
    /// first colon, and it is kept unchanged. If no field matches, or any step throws, the input is
    /// returned untouched. For example, with "Authorization" the line "Authorization: Basic abc"
    /// becomes "Authorization: ******".
    /// </summary>
    private string MaskSecureHeaders(string headers,string secureFields)
    {
      if (DataUtil.hZ(secureFields)) return headers;
      try {
        string[] fields = DataUtil.k(secureFields,",",true);
        if (fields.Length == 0) return headers;
        int lineEnd = headers.IndexOf("\r\n", StringComparison.Ordinal);
        int colon = headers.IndexOf(":", StringComparison.Ordinal);
        string requestLine = "";
        string headerText = headers;
        if (lineEnd < colon) {
          requestLine = DataUtil.vv(headers, 0, (lineEnd + "\r\n".Length));
          headerText = DataUtil.JJ(headers, (lineEnd + "\r\n".Length));
        }
        ObjectList parsed = new ObjectList();
        HeaderParser.G(parsed,headerText);
        bool masked = false;
        for (int index = 0; index < parsed.Count; index++) {
          HttpHeader header = (HttpHeader)parsed[index];
          for (int field = 0; field < fields.Length; field++) {
            if (header.w(fields[field])) {
              header.S("******");
              masked = true;
              break;
            }
          }
        }
        // When something was masked, the text is rebuilt from the parsed headers, so the spacing
        // is normalised to "name: value" for every line, not only the masked ones.
        if (!masked) return headers;
        JsonWriter result = new JsonWriter();
        result.IX(requestLine);
        for (int index = 0; index < parsed.Count; index++) {
          HttpHeader header = (HttpHeader)parsed[index];
          result.IX(header.t());
          result.IX(": ");
          result.IX(header.k());
          result.IX("\r\n");
        }
        result.IX("\r\n");
        return result.Y();
      } catch (System.Exception) {
        return headers;
      }
    }

    /// <summary>
    /// Returns a flat list that alternates names and values. The pseudo-headers come first (:method
    /// in upper case, :scheme, :path, :authority), followed by every header from BuildRequestText
    /// without its request line, except Host, which :authority replaces. :authority leaves the port
    /// out only for 80, so https on 443 gives "h:443". The joined text is stored in bii for the
    /// SentHeaders setting.
    /// </summary>
    private ObjectList BuildHttp2Headers(string method) {
      ObjectList headers = new ObjectList();
      headers.Add(":method");
      headers.Add(method.ToUpper(System.Globalization.CultureInfo.InvariantCulture));
      headers.Add(":scheme");
      headers.Add(this.bhb);
      headers.Add(":path");
      if (this.biu) {
        headers.Add(this.bha);
      } else {
        headers.Add(this.bhd);
      }

      headers.Add(":authority");
      if (this.bid == 80) {
        headers.Add(this.bhc);
      } else {
        headers.Add(this.bhc + ":" + this.bid.ToString());
      }

      this.bii = this.BuildRequestBytes(method);
      string[] lines = DataUtil.G(this.BuildRequestText(method, false), "\r\n");
      int index = 0;
      while (index < lines.Length) {
        string line = lines[index];
        int colon = line.IndexOf(":", StringComparison.Ordinal);
        if (colon >= 0) {
          string name = DataUtil.vv(line, 0, colon).Trim();
          string value = DataUtil.JJ(line, colon + 1).Trim();
          if (!DataUtil.Jk(name, "Host")) {
            headers.Add(name);
            headers.Add(value);
          }
        }
        index++;
      }

      string text = "";
      for (int pair = 0; pair < headers.Count; pair += 2) {
        text = text + (string)headers[pair] + ": " + (string)headers[pair + 1] + "\r\n";
      }

      this.bii = ResponseReader.o(text);
      return headers;
    }

    /// 
    /// <summary>
    /// Returns the request line and headers as bytes.
    /// </summary>
    /// 
    protected internal byte[] BuildRequestBytes(string method) {
      // Encodes the full HTTP/1.x head with ResponseReader.o. Every call also runs
      // BuildRequestText, so it records fS and consumes HttpCookies.
      return ResponseReader.o(BuildRequestHeaders(method));
    }

    /// 
    /// <summary>
    /// Lets subclasses append extra request headers.
    /// </summary>
    protected internal virtual void AppendExtraHeaders(JsonWriter text) {
    }

    /// 
    /// <summary>
    /// Sends the request using the platform HTTP client.
    /// </summary>
    private void SendPlatformRequest(string method, bool hasBody) {
      // A timeout of 0 means no limit; it is mapped to -1 for HttpWebRequest below.
      int timeout = GetTimeout() * TimeoutMultiplier;
      int protocols = 0;
      int enabled = GetEnabledProtocols();
      // Only protocols that are both enabled on the component and defined by the running framework
      // are copied; Enum.IsDefined guards Tls11 and Tls12. The result is written to the
      // process-wide ServicePointManager.SecurityProtocol, so it also affects other HttpWebRequest
      // users in the process. When no flag matches, the setting is left as it was.
      if ((enabled & (int)System.Net.SecurityProtocolType.Ssl3) == (int)System.Net.SecurityProtocolType.Ssl3) {
        protocols = protocols | (int)System.Net.SecurityProtocolType.Ssl3;
      }
      if ((enabled & (int)System.Net.SecurityProtocolType.Tls) == (int)System.Net.SecurityProtocolType.Tls) {
        protocols = protocols | (int)System.Net.SecurityProtocolType.Tls;
      }
      if (System.Enum.IsDefined(typeof(System.Net.SecurityProtocolType), System.Net.SecurityProtocolType.Tls11)) {
        if ((enabled & (int)System.Net.SecurityProtocolType.Tls11) == (int)System.Net.SecurityProtocolType.Tls11) {
          protocols = protocols | (int)System.Net.SecurityProtocolType.Tls11;
        }
      }
      if (System.Enum.IsDefined(typeof(System.Net.SecurityProtocolType), System.Net.SecurityProtocolType.Tls12)) {
        if ((enabled & (int)System.Net.SecurityProtocolType.Tls12) == (int)System.Net.SecurityProtocolType.Tls12) {
          protocols = protocols | (int)System.Net.SecurityProtocolType.Tls12;
        }
      }
      if (protocols != 0) {
        System.Net.ServicePointManager.SecurityProtocol = (System.Net.SecurityProtocolType)protocols;
      }
      string url = bhb + "://" + bhc + ":" + bid.ToString() + bhd;
      System.Net.HttpWebRequest request = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(new System.Uri(url));
      request.Method = method;

      // sendAuthorizationHeader lets the generated Authorization header through only when no
      // Credentials object is used and AuthScheme is not 2. Under scheme 2 the header was already
      // set directly.
      bool sendAuthorizationHeader = false;

      if (base.Q == 2) {
        request.Headers["Authorization"] = this.h;
      }

      // NTLM or Negotiate without a user name uses the process's default credentials. With a user
      // name, a NetworkCredential carries the user, password and base.domain. In both cases
      // HttpWebRequest performs the handshake itself.
      if ((bhh == null || bhh.Length == 0) && (base.Q == 4 || base.Q == 5)) {
        request.Credentials = System.Net.CredentialCache.DefaultCredentials;
      } else if (bhh != null && bhh.Length != 0) {
        request.Credentials = new System.Net.NetworkCredential(bhh, d, base.domain);
      } else if (base.Q != 2) {
        sendAuthorizationHeader = true;
      }

      // FollowRedirects 0 disables platform redirects; any other value enables them, and
      // HandleRedirect's same-scheme rule for mode 2 is not applied on this path.
      request.AllowAutoRedirect = bhg != 0;
      request.SendChunked = V;
      request.KeepAlive = u;
      request.PreAuthenticate = this.bhy;
      if (l) {
        request.AutomaticDecompression = System.Net.DecompressionMethods.GZip | System.Net.DecompressionMethods.Deflate;
      }
      request.Timeout = timeout == 0 ? -1 : timeout;
      request.ReadWriteTimeout = timeout == 0 ? -1 : timeout;

      AttachCertificateValidation(request);
      if (bih != null && bih.Length > 0) {
        request.ContentType = bih;
      }

      // With write buffering off the body streams directly, so ContentLength or SendChunked must
      // be set before the request stream is opened. The header loop below sets ContentLength.
      request.AllowWriteStreamBuffering = false;

      bii = BuildRequestBytes(method);
      ObjectList headers = new ObjectList();
      // HttpWebRequest rejects restricted headers in its Headers collection, so these go through
      // typed properties instead. Connection, Host, Proxy-Authorization and Transfer-Encoding are
      // dropped because the platform produces them. Dates are parsed with DateTime.Parse in the
      // current culture. Any header not listed is copied as-is by the assignment after the switch.
      HeaderParser.G(headers, BuildRequestText(method, false));
      foreach (HttpHeader header in headers) {
        switch (header.t()) {
          case "Authorization":
            // Inside this switch, break falls through to the generic Headers assignment and
            // continue skips the header, so Authorization is copied only when
            // sendAuthorizationHeader is set.
            if (sendAuthorizationHeader) {
              break;
            }
            continue;
          case "Connection":
          case "Host":
          case "Proxy-Authorization":
          case "Transfer-Encoding":
            continue;
          case "Accept":
            request.Accept = header.k();
            continue;
          case "Content-Type":
            request.ContentType = header.k();
            continue;
          case "Content-Length":
            request.ContentLength = Int64.Parse(header.k());
            continue;
          case "If-Modified-Since":
            request.IfModifiedSince = DateTime.Parse(header.k());
            continue;
          case "Referer":
            request.Referer = header.k();
            continue;
          case "User-Agent":
            request.UserAgent = header.k();
            continue;
          case "Date":
            request.Date = DateTime.Parse(header.k());
            continue;
        }
        request.Headers[header.t()] = header.k();
      }

      bool proxySet = false;
      // When firewallSettings.w() is true the default system proxy is used. Firewall types 1, 4
      // and 5 become an explicit WebProxy with the configured or default credentials. Any other
      // non-zero type cannot be expressed here and fails with error 118. Only when none of this
      // applies are bio's settings tried.
      if (firewallSettings.w()) {
        request.Proxy = System.Net.WebProxy.GetDefaultProxy();
        proxySet = true;
      } else {
        switch (firewallSettings.A()) {
          case 1:
          case 4:
          case 5:
            request.Proxy = new System.Net.WebProxy(firewallSettings.k(), firewallSettings.N());
            proxySet = true;
            if (firewallSettings.q() != null && firewallSettings.q().Length > 0)
              request.Proxy.Credentials = new System.Net.NetworkCredential(firewallSettings.q(), firewallSettings.S());
            else
              request.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials;
            break;
          case 0:
            break;
          default:
            throw (new BleException(118,"Only HTTP/NTLM/NEGOTIATE firewall tunnels are support with platform client."));
        }
      }

      if (proxySet == false) {
        if (this.bio.N()) request.Proxy = System.Net.WebProxy.GetDefaultProxy();
        else if (!DataUtil.hZ(this.bio.j())) {
          request.Proxy = new System.Net.WebProxy(this.bio.j(), this.bio.k());
          if (!DataUtil.hZ(this.bio.Y())) request.Proxy.Credentials = new System.Net.NetworkCredential(this.bio.Y(), this.bio.q());
          else request.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials;
        }
      }

      System.IAsyncResult asyncResult = null;
      AsyncCompletion completion = new AsyncCompletion();
      // HttpWebRequest.BeginGetRequestStream is polled with WaitRemaining, so component events
      // keep firing and CheckAbort can react to Interrupt. OnConnectResult reports success, or the
      // wrapped error 151, before that error is rethrown.
      if (hasBody) {
        System.IO.Stream requestStream = null;
        try {
          asyncResult = request.BeginGetRequestStream(new System.AsyncCallback(OnAsyncComplete), completion);
          while (!completion.t) {
            CheckAbort(request);
            WaitRemaining();
          }
          requestStream = request.EndGetRequestStream(asyncResult);
          this.OnConnectResult(null);
        } catch (System.Net.WebException ex) {
          BleException error = new BleException(ex, 151,"Cannot get HTTP request stream: " + BleException.MessageOf(ex));
          this.OnConnectResult(error);
          throw(error);
        }


        using (requestStream) {
          System.IO.Stream source = null;
          bool closeSource = false;
          string sourceName = "";

          // A compressed upload streams the output of GetCompressedStream and always closes it.
          // Otherwise the upload stream is used, and the attached file is opened only when no
          // stream is set. Post data is written first, then the stream.
          if (bit.l()) {
            source = (System.IO.Stream)GetCompressedStream();
            closeSource = true;
            sourceName = "DeflateStream";
          } else {
            source = (System.IO.Stream)base.P;
            closeSource = this.closeStreamAfterTransfer;
            sourceName = "UploadStream";
            if (source == null && blf != null && blf.Length > 0) {
              try {
                source = new System.IO.FileStream(blf, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                sourceName = "AttachedFile";
                closeSource = true;
              } catch (System.IO.IOException ex) {
                throw (new BleException(ex, 151,"Cannot open AttachedFile: " + BleException.MessageOf(ex)));
              }
            }
            // bli[0].t is the upload total that RaiseTransferEvent divides into PercentDone.
            // StartTransfer fires only when there is something to send or AlwaysFireStartTransfer
            // (bgx) is on, and the EndTransfer after the copy uses the same test, so the two stay
            // paired.
            blh = 0;
            bli[0].t = 0;
            if (bif != null) bli[0].t += bif.Length;
            if (source != null) bli[0].t += source.Length;
            if (bli[0].t > 0 || bgx) RaiseStartTransfer(0);
            if (bif != null) {
              try {
                int remaining = bif.Length;
                int offset = 0;
                // Post data goes out in pieces of at most 4096 bytes; for example, 10000 bytes are
                // written as 4096, 4096 and 1808, with a Transfer event after each piece.
                int chunk = System.Math.Min(remaining, 4096);
                while (chunk > 0) {
                  CheckAbort(request);
                  requestStream.Write(bif, offset, chunk);

                  // When TransferredRequest is enabled, bij receives a copy of every body piece
                  // that is written.
                  if (bij != null) {
                    bij.k(bif, offset, chunk);
                  }
                  blh += chunk;
                  RaiseTransferEvent(0, blh, bif);
                  remaining -= chunk;
                  offset += chunk;
                  chunk = System.Math.Min(remaining, 4096);
                }
              } catch (System.IO.IOException ex) {
                throw (new BleException(ex, 151,"Cannot upload data: " + BleException.MessageOf(ex)));
              }
            }
          }
          if (source != null) {
            try {
              try {
                int read = 0;
                byte[] buffer = new byte[4096];
                while ((read = source.Read(buffer, 0, buffer.Length)) > 0) {
                  CheckAbort(request);
                  requestStream.Write(buffer, 0, read);

                  if (bij != null) {
                    bij.k(buffer, 0, read);
                  }
                  blh += read;
                  this.k(0, this.blh, buffer, 0, read);
                }
              } catch (System.IO.IOException ex) {
                throw (new BleException(ex, 151,"Cannot upload " + sourceName + ": " + BleException.MessageOf(ex)));
              }
            } finally {
              // The source is closed only when this method owns it (a file it opened, the
              // compressed stream, or CloseStreamAfterTransfer), and this happens even after an
              // upload failure.
              if (closeSource) source.Close();
            }
          }

          if (bli[0].t > 0 || bgx) this.RaiseEndTransfer(0);
        }
      } else {
        if (bgx) {
          RaiseStartTransfer(0);
          this.RaiseEndTransfer(0);
        }
      }
      int statusCode = 0;
      string statusDescription = "";
      // The completion object from the upload wait is reused, so its flag must be cleared before
      // the response wait begins.
      completion.t = false;
      System.Net.HttpWebResponse response = null;
      BleException responseError = null;
      try {
        asyncResult = request.BeginGetResponse(new System.AsyncCallback(OnAsyncComplete), completion);
        while (!completion.t) {
          CheckAbort(request);
          WaitRemaining();
        }
        response = (System.Net.HttpWebResponse)request.EndGetResponse(asyncResult);
      } catch (System.Net.WebException ex) {
        // A WebException that carries a response (for example a 401 or a 404) is treated as a
        // normal reply, so its status and headers are processed and CheckResponseStatus raises the
        // HTTP error. Only failures without any response become error 151.
        if (ex.Response != null) {
          response = (System.Net.HttpWebResponse)ex.Response;
        } else {
          responseError = new BleException(ex, 151,"Cannot retrieve HTTP response: " + BleException.MessageOf(ex));
        }
      } catch (BleException ex) {
        responseError = ex;
      } catch (System.Exception ex) {
        responseError = new BleException(ex, 151,"Cannot retrieve HTTP response: " + BleException.MessageOf(ex));
      }
      // Requests without a body have not raised OnConnectResult yet, so it is raised now with the
      // outcome of the response wait.
      if (!hasBody) {
        this.OnConnectResult(responseError);
      }

      if (responseError != null) throw (responseError);

      using (response) {
        statusCode = (int)response.StatusCode;
        statusDescription = response.StatusDescription;
        RaiseStatusLine(this.GetHttpVersion(), statusCode, statusDescription);
        // bho is rebuilt as "HTTP/<configured version> <code> <reason>", using the component's
        // HttpVersion rather than the version the server answered with.
        bho = "HTTP/" + this.GetHttpVersion() + " " + statusCode.ToString() + " " + statusDescription;
        headers.Clear();
        bil.H();
        // Each header value is added to the TransferredHeaders buffer and passed to ProcessHeader,
        // so cookies, content type, challenges and redirect location are handled as on the socket
        // path.
        foreach (string name in response.Headers.Keys) {
          foreach (string value in response.Headers.GetValues(name)) {
            bil.A(DataUtil.JC(name + ": " + value + "\r\n", ResponseReader.r()));
            ProcessHeader(name, value);
          }
        }

        try {
          try {
            using (System.IO.Stream responseStream = response.GetResponseStream()) {
              GetPendingBytes();
              bim.S();
              // When WaitShort() is true the body goes to the file (T = 2), opened through l at
              // the offset from GetAppendOffset when base.X is set. Otherwise it goes to memory (T
              // = 1).
              if (WaitShort()) {
                T = 2;
                if (base.X != null && base.X.Length > 0) {
                  l(GetAppendOffset());
                }
              } else {
                T = 1;
              }
              int read = 0;
              byte[] buffer = new byte[4096];
              this.RaiseStartTransfer(1);
              while ((read = responseStream.Read(buffer, 0, buffer.Length)) > 0) {
                CheckAbort(request);
                bgu += read;
                bgv += read;
                // For memory output, TransferredDataLimit (H) caps storage: each read is trimmed
                // to H minus bim.l(). bgu and bgv have already counted the full read, so
                // BytesTransferred still reports everything received.
                if (T == 1) {
                  if (H > 0) {
                    read = System.Math.Min(read, (int) (H - bim.l()));
                  }
                  if (read > 0) {
                    bim.k(buffer, 0, read);
                  }
                  RaiseTransferEvent(1, bgu, DataUtil.u(buffer, 0, read));
                } else if (T == 2) {
                  // A file-write failure sets T to 0 and passes the error to j and BJ without
                  // leaving the loop. The rest of the body is still read, but later reads neither
                  // store nor write data.
                  try {
                    this.j(buffer, 0, read, EmptyBytes.h);
                    RaiseTransferEvent(1, bgu, EmptyBytes.h);
                  } catch (BleException ex) {
                    this.T = 0;
                    this.j(ex);
                    BJ(ex);
                  }
                }
              }
              this.RaiseEndTransfer(1);
            }
            this.OnDisconnected(null);
          } catch (System.Exception ex) {
            BleException error = new BleException(ex, 163,"HTTP protocol error. Cannot read reply: " + BleException.MessageOf(ex));
            this.OnDisconnected(error);
            throw (error);
          }
        } finally {
          // CheckResponseStatus runs in the finally block, so a non-2xx status becomes the thrown
          // error even when reading the body also failed.
          this.CheckResponseStatus();
        }
      }
    }


    /// <summary>
    /// Looks up HttpWebRequest.ServerCertificateValidationCallback by reflection only on the first
    /// call per instance (OW marks the lookup as done, bjc caches the result), so the code still
    /// runs on frameworks without that property. When the property is found,
    /// ValidateServerCertificate is installed on each request.
    /// </summary>
    private void AttachCertificateValidation(System.Net.HttpWebRequest request) {
      if (!OW) {
        OW = true;
        bjc = typeof (System.Net.HttpWebRequest).GetProperty("ServerCertificateValidationCallback");
      }
      if (bjc != null) {
        bjc.SetValue(request, new System.Net.Security.RemoteCertificateValidationCallback(ValidateServerCertificate), null);
        Log(".NET 4.5 or higher is present on this system. The SSLServerAuthentication event will be fired.");
      } else {
        Log(".NET 4.5 or higher is not present on this system. The SSLServerAuthentication event will not be fired.");
      }
    }

    /// <summary>
    /// Starts with acceptance only when there are no policy errors, then lets
    /// ValidateCertificateCore overwrite accept[0] through the one-element array. HttpWebRequest
    /// can invoke the callback on another thread, so the lock on crr serializes it with other code
    /// that locks crr.
    /// </summary>
    private bool ValidateServerCertificate(object sender,System.Security.Cryptography.X509Certificates.X509Certificate certificate,System.Security.Cryptography.X509Certificates.X509Chain chain,System.Net.Security.SslPolicyErrors errors)
    {
      bool[] accept = new bool[]{errors == System.Net.Security.SslPolicyErrors.None};
      lock(crr)
      {
        ValidateCertificateCore(certificate.GetRawCertData(), certificate.Subject, certificate.Issuer, "SslPolicyErrors." + errors.ToString(), accept);
      }
      return accept[0];
    }

    /// <summary>
    /// Called between each step and each buffer of the platform path. Once Interrupt has set bhr,
    /// the request is aborted and FN() runs.
    /// </summary>
    private void CheckAbort(System.Net.HttpWebRequest request) {
      if (bhr) {
        request.Abort();
        FN();
      }
    }

    /// 
    /// <summary>
    /// Marks the asynchronous operation as completed.
    /// </summary>
    /// 
    private void OnAsyncComplete(System.IAsyncResult result) {
      // Runs when the platform completes an asynchronous call and sets completion.t, the flag the
      // polling loops in SendPlatformRequest test on each pass.
      AsyncCompletion completion = result.AsyncState as AsyncCompletion;
      completion.t = true;
    }

    protected internal void SendRequestByVersion(string method, bool hasBody) {
      // SetSslKeyLogFile throws 202 for any version other than 1.0, 1.1, 2.0 or 3.0, so an invalid
      // HttpVersion fails before any connection is made. bhq starts out equal to the configured
      // version, and SendHttp2Request may lower it to 1.1.
      this.SetSslKeyLogFile(this.M);
      LogVerbose("HTTP Method: " + method, "Info");
      LogVerbose("HTTP Version: " + M, "Info");
      bhq = M;
      if (!IsConnected()) this.SetRecordToFile("");
      LogTrace("UsePlatformHTTPClient: " + D.ToString(), "Info");
      LogTrace("UseInternalSecurityAPI: " + (M.Equals("3.0") || ((EmptyBytes)this).H()).ToString(), "Info");

      if (M.Equals("2.0")) SendHttp2Request(method,hasBody);
      else if (M.Equals("3.0")) SendHttp3Request(method, hasBody);
      else SendHttp1Request(method, hasBody);
    }

    /// <summary>
    /// Clears the previous response's status, challenges, headers and download total. It prepares
    /// proxies and the endpoint only when not connected, so a kept-alive connection is reused
    /// without a new proxy lookup. The platform client takes over entirely when
    /// UsePlatformHTTPClient (D) is on.
    /// </summary>
    protected internal void SendHttp1Request(string method, bool hasBody) {
      bli[1].t = 0;
      bho = "";
      bhu = "";
      bhv = "";
      bis.Clear();
      bil.H();
      if (!IsConnected()) {
        PrepareConnection(method);
      } else {
        LogInfo("Already Connected. Sending Request: " + method + " (HTTP " + M + ") to " + GetFullUrl());
      }
      if (fr.Length > 0) {
        // MethodOverride (fr) changes only the verb on the wire. bgr still holds the original
        // action, so body and HEAD decisions follow the action, not the override.
        method = fr;
      }
      if (D) {
        bhr = false;
        SendPlatformRequest(method, hasBody);
      } else {
        if (!IsConnected()) {
          // A previous close may still be running. The loop waits until IsDisconnecting() clears
          // before GetTls13KeyShareGroups() is called.
          while (IsDisconnecting()) {
            LogTrace("Waiting for disconnect operation to complete", "Info");
            WaitRemaining();
          }
          GetTls13KeyShareGroups();
          LogTrace("Remote Host IP: " + this.GetRemoteHostIp(), "Info");
        }
        string headers = BuildRequestHeaders(method);
        // bii keeps the unmodified head for SentHeaders. ModifyHeaders changes only the copy that
        // is logged at LogLevel 3 or above.
        bii = ResponseReader.o(headers);
        LogTrace("Sending Headers", "Info");
        if (!(bja < 3)) {
          headers = ModifyHeaders(headers);
          LogTrace(headers, "RequestHeaders");
        }
        System.Exception error = null;
        try {
          try {
            nv(bii, 1);
            // Chunked upload turns on SetSuppressEvents while the body is sent; the finally block
            // below turns it off again.
            if (V) SetSuppressEvents(true);
            long uploadSize = 0;
            // The upload size is the compressed length for a compressed, non-chunked body (a
            // chunked compressed body stays at 0), or post-data bytes plus base.GetNtlmLog()
            // otherwise. A chunked request with a size of 0 still uploads, through the
            // Transfer-Encoding test below.
            if (hasBody && ShouldSendBody()) {
              if (bit.l()) {
                if (!V) uploadSize = GetCompressedLength();
              }
              else {
                uploadSize = base.GetNtlmLog() + this.bif.Length;
              }
            }
            if (uploadSize > 0 || (V && headers.Contains("Transfer-Encoding: chunked"))) {
              LogVerbose("Upload Size: " + uploadSize.ToString(), "Info");
              bli[0].t = uploadSize;
              blh = 0;
              // Upload StartTransfer and EndTransfer fire only when no redirect location g is
              // pending, or when AlwaysFireStartTransfer is on. The same test guards both, so they
              // stay paired.
              if (this.g.Length == 0 || bgx) {
                RaiseStartTransfer(0);
              }
              if (bit.l()) {
                IDataStream compressed = GetCompressedStream();
                // A compressed stream built from the caller's upload stream is closed only under
                // CloseStreamAfterTransfer. When it came from post data or a file (base.P is
                // null), it is always closed.
                bool closeAfter = base.P == null || closeStreamAfterTransfer;
                SendBody(compressed, "DeflateStream", closeAfter);
                if (closeAfter) base.P = null;
              } else {
                if (bif.Length != 0) {
                  LogVerbose("Preparing PostData", "Info");
                  SendBody(new MemoryStreamWrapper(bif), "PostData", true);
                }
                if (base.P != null) {
                  SendBody(base.P, "UploadStream", closeStreamAfterTransfer);
                  if (closeStreamAfterTransfer) {
                    base.P = null;
                  }
                } else if (blf != null && blf.Length > 0) {
                  try {
                    SendBody(new StreamAdapter(new FileReadStream(blf)), "AttachedFile", true);
                  } catch (System.IO.IOException ex) {
                    throw (new BleException(ex, 151,"Cannot open AttachedFile: " + BleException.MessageOf(ex)));
                  }
                }
              }
              // A chunked body ends with the zero-size chunk and an empty trailer; the server
              // waits for this terminator.
              if (V) {
                u("0\r\n\r\n", 1);
                LogVerbose("Sending Chunk: 0\r\n\r\n", "Info");
              }
              if (this.g.Length == 0 || bgx) {
                this.RaiseEndTransfer(0);
              }
            } else {
              if (bgx) {
                RaiseStartTransfer(0);
                RaiseEndTransfer(0);
              }
            }
            LogVerbose("Request Sent", "Info");
          } catch (System.Exception ex) {
            error = ex;
          }
        } finally {
          // ReadResponse runs even when sending failed, so a server that answered early (for
          // example 401 during an upload) is still read. It receives the send error so it can
          // rethrow it when no status line arrived.
          ReadResponse(error);
          SetSuppressEvents(false);
        }
        if (error != null) {
          throw (new BleException(error));
        }
      }
    }

    /// <summary>
    /// Connects with ALPN when not already connected, then uses HTTP/2 only when the server's ALPN
    /// list contains "h2", or when Ol is set on a connection where IsProxyEnabled() is false.
    /// Otherwise it falls back to HTTP/1.1 when AllowHTTPFallback (OO) is on and IsProxyEnabled()
    /// is true, and throws 161 in every other case. On the HTTP/2 path it sends the header list,
    /// streams the body, then pumps events until HandleProtocolEvent sets bgs to 4.
    /// </summary>
    protected internal void SendHttp2Request(string method, bool hasBody) {
      this.bis.Clear();
      this.bil.H();
      if (!this.IsConnected()) {
        this.PrepareConnection(method);
      } else {
        this.LogInfo("Already Connected. Sending Request: " + method + " (HTTP " + this.M + ") to " + this.GetFullUrl());
      }

      if (this.fr.Length > 0) {
        method = this.fr;
      }

      if (!IsConnected()) {
        // Bit 4 of crs is set for the connect when SecureChannel.SupportsAlpn is false and the SSL
        // provider is not 1. The finally block always clears it again: &= -5 is &= ~4, which
        // removes only that bit.
        if (!SecureChannel.SupportsAlpn) if (!(GetSslProvider() == 1)) crs |= 4;
        try {
          GetTls13KeyShareGroups();
          LogTrace("Remote Host IP: " + this.GetRemoteHostIp(), "Info");
          if (u) bic.Ts();
        } finally { crs &= -5; }
      }
      bool useHttp2 = false;
      if (this.CloseRecordFile().Length > 0) {
        this.LogVerbose("Received ALPN: " + this.CloseRecordFile(), "Info");
        string[] protocols = DataUtil.G(this.CloseRecordFile(),",");
        for (int index = 0; index < protocols.Length; index++) {
          if (protocols[index].Equals("h2")) {
            useHttp2 = true;
            break;
          }
        }
      }
      else if (Ol && !IsProxyEnabled()) {
        useHttp2 = true;
      }
      if (!useHttp2) {
        if (!this.OO) throw (new BleException(161,"Server does not support HTTP/2 and AllowHTTPFallback is False."));
        if (IsProxyEnabled()) Log("Server does not support ALPN protocol h2. Falling back to HTTP/1.1");
        else throw (new BleException(161,"Plaintext URLs are not supported over HTTP/2."));
        // After a fallback, bhq is set to 1.1 so the HTTP/1.1 request line and
        // NegotiatedHTTPVersion report the version actually used.
        this.bhq = "1.1";
        SendHttp1Request(method,hasBody);
      }
      else {
        // Line mode is turned off and the terminator cleared because HTTP/2 frames are binary and
        // FireDataIn hands raw bytes to bic.
        this.SetSingleLineMode(false);
        this.SetEncryptionKey(EmptyBytes.h);
        bool uploading = false;
        try {
          if(!bic.i())bic.TT();
          if (V) SetSuppressEvents(true);
          long uploadSize = 0;
          if (hasBody && ShouldSendBody()) {
            uploadSize = base.GetNtlmLog() + this.bif.Length;
          }
          ObjectList headers = BuildHttp2Headers(method);
          // The second argument to bic.t is true only when the upload size is 0. Body data then
          // goes through SendHttp2Body, and the final bic.nQ call has a true last argument.
          bic.t(headers, uploadSize == 0);
          uploading = (uploadSize > 0 || (V && base.P != null));
          if (uploading) {
            LogVerbose("Upload Size: " + uploadSize.ToString(), "Info");
            bli[0].t = uploadSize;
            blh = 0;
            if (this.g.Length == 0 || bgx) {
              RaiseStartTransfer(0);
            }
            if (bif.Length != 0) {
                LogVerbose("Preparing PostData", "Info");
                SendHttp2Body(new MemoryStreamWrapper(bif), "PostData", true);
            }
            if (base.P != null) {
              SendHttp2Body(base.P, "UploadStream", closeStreamAfterTransfer);
              if (closeStreamAfterTransfer) {
                base.P = null;
              }
            } else if (blf != null && blf.Length > 0) {
              try {
                SendHttp2Body(new StreamAdapter(new FileReadStream(blf)), "AttachedFile", true);
              } catch (System.IO.IOException ex) {
                throw (new BleException(ex, 151,"Cannot open AttachedFile: " + BleException.MessageOf(ex)));
              }
            }
            bic.nQ(null, 0, 0, true);
          }
          else {
            if (bgx) RaiseStartTransfer(0);
          }
          LogVerbose("Request Sent", "Info");

          SetReadEnabled(true);
          while (IsConnected() && !(bgs == 4)) {
            WaitRemaining();
          }
        } catch (System.Exception ex) {
          // On any failure bic.TF() runs before the exception is rethrown as a BleException.
          // ResetRequestState calls the same method.
          bic.TF();
          throw (new BleException(ex));
        }
        try {
          bic.TG();
          if (!u) bic.Ts();
          CheckResponseStatus();
        } finally {
          // Upload EndTransfer is raised in a finally block, so it still fires when
          // CheckResponseStatus throws for an HTTP error.
          if (uploading && this.g.Length == 0 || bgx) this.RaiseEndTransfer(0);
        }
      }
    }

    public override bool IsConnected() {
      // With HttpVersion 3.0 the connection state comes from the Http3Connection in F, not from
      // the base socket. ChangeConnection is routed the same way.
      if (this.M.Equals("3.0")) {
        return this.F.l();
      }
      return base.IsConnected();
    }

    public override void ChangeConnection(bool connected)
    {
      if (this.M.Equals("3.0")) {
        F.H(connected);
      }
      else {
          base.ChangeConnection(connected);
      }
    }

    public void LogDebugText(string text) {
      // Forwards to bip only when bip is set; otherwise the text is dropped.
      if (bip != null) bip.XL(text);
    }

    public void RaiseServerCertificate(byte[] certificate,string subject,string issuer,string status,bool[] accept) {
      // Forwards certificate details and the writable accept flag to bip; without bip, accept
      // keeps its incoming value.
      if (bip != null) bip.Z(certificate,subject,issuer,status,accept);
    }

    /// <summary>
    /// Follows the HTTP/2 flow but has no fallback: a connection where IsProxyEnabled() is false
    /// fails with 166. The header list comes from F.N using the scheme, method and path (the full
    /// URL under AbsoluteURI), and each request uses the stream id from F.x(). Body sources follow
    /// the same order as the other paths: post data, then the upload stream, or else the attached
    /// file.
    /// </summary>
    protected internal void SendHttp3Request(string method, bool hasBody) {
      this.bis.Clear();
      this.bil.H();
      if (!this.IsConnected()) {
        this.PrepareConnection(method);
      } else {
        this.LogInfo("Already Connected. Sending Request: " + method + " (HTTP " + this.M + ") to " + this.GetFullUrl());
      }

      if (this.fr.Length > 0) {
        method = this.fr;
      }

      if (!this.IsProxyEnabled()) throw (new BleException(166,"Plaintext URLs are not supported over HTTP/3."));
      if (!IsConnected()) {
        F.V();
        LogTrace("Remote Host IP: " + F.Y(), "Info");
      }
      bool uploading = false;
      long streamId = -1;
      try {
        long uploadSize = 0;
        if (hasBody && ShouldSendBody()) {
          uploadSize = base.GetNtlmLog() + this.bif.Length;
        }

        ObjectList headers = F.N(bhb, method, biu ? bha : bhd);
        streamId = F.x();
        // bii is first set from BuildRequestBytes, which also records fS for digest authorization,
        // and is then replaced by the text of the HTTP/3 header list that is actually sent.
        bii = BuildRequestBytes(method);

        string headerText = "";
        for (int pair = 0; pair < headers.Count; pair += 2) {
          headerText = headerText + (string)headers[pair] + ": " + (string)headers[pair + 1] + "\r\n";
        }
        bii = ResponseReader.o(headerText);
        LogTrace("Sending Headers", "Info");
        if (!(bja < 3)) {
          headerText = ModifyHeaders(headerText);
          LogTrace(headerText, "RequestHeaders");
        }
        uploading = (uploadSize > 0 || (V && base.P != null));
        // The last argument to F.k is true only when nothing will be uploaded.
        this.F.k(streamId, headers, !uploading);
        if (uploading) {
          LogVerbose("Upload Size: " + uploadSize.ToString(), "Info");
          bli[0].t = uploadSize;
          blh = 0;
          if (this.g.Length == 0 || bgx) {
            RaiseStartTransfer(0);
          }
          if (bif.Length != 0) {
            LogVerbose("Preparing PostData", "Info");
            this.F.l(streamId, new MemoryStreamWrapper(bif), true);
          }
          if (base.P != null) {
            this.F.l(streamId, base.P, closeStreamAfterTransfer);
            if (closeStreamAfterTransfer) {
              base.P = null;
            }
          } else if (blf != null && blf.Length > 0) {
            try {
              this.F.l(streamId, new StreamAdapter(new FileReadStream(blf)), true);
            } catch (System.IO.IOException ex) {
              throw (new BleException(ex, 151,"Cannot open AttachedFile: " + BleException.MessageOf(ex)));
            }
          }
        }
        else {
          if (bgx) RaiseStartTransfer(0);
        }
        LogVerbose("Request Sent", "Info");

        SetReadEnabled(true);
        while (IsConnected() && !(bgs == 4)) {
          WaitRemaining();
        }
      } catch (System.Exception ex) {
        F.G();
        throw (new BleException(ex));
      }
      try {
        // The stream is passed to F.f only when an id was allocated. Without KeepAlive, F.j() runs
        // before the status is checked.
        if (streamId >= 0) this.F.f(streamId);
        if (!u) F.j();
        CheckResponseStatus();
      } finally {
        if (uploading && this.g.Length == 0 || bgx) this.RaiseEndTransfer(0);
      }
    }

    /// <summary>
    /// Copies source to the socket in buffers of ChunkSize (biw) when chunked and biw is positive,
    /// and 8192 bytes otherwise. In chunked mode each buffer is framed as the size line from
    /// DataUtil.hY(read), then the data, then EmptyBytes.Q. At LogLevel 3 the framing and the data
    /// are logged as RequestBody.
    /// </summary>
    private void SendBody(IDataStream source, string sourceName, bool closeSource) {
      try {
        try {
          int read = 0;
          byte[] buffer = null;
          if (V && biw > 0) {
            buffer = new byte[biw];
          } else {
            buffer = new byte[8192];
          }
          LogVerbose("Sending Body", "Info");

          while ((read = source.L(buffer, 0, buffer.Length)) > 0) {
            if (V) {
              if (!(bja < 3)) {
                LogTrace(DataUtil.hY(read) + "\r\n","RequestBody");
              }
              u(DataUtil.hY(read) + "\r\n", 1);
            }
            if (!(bja < 3)) {
              LogTrace(DataUtil.vI(buffer, 0, read),"RequestBody");
            }
            this.k(buffer, 0, read, 2);
            if (V) {
              if (!(bja < 3)) {
                LogTrace("\r\n", "RequestBody");
              }
              nv(EmptyBytes.Q, 1);
            }
          }
        } catch (System.Exception ex) {
          // Any failure is wrapped as error 151 naming the source ("PostData", "UploadStream",
          // "AttachedFile" or "DeflateStream"), so the caller can tell which part failed.
          string message = "Cannot upload " + sourceName + ": " + BleException.MessageOf(ex);
          throw (new BleException(ex, 151, message));
        }

      }
      finally {
        // The source is closed only when it is owned here. IO errors from closing are ignored, so
        // they never replace the upload's own result.
        if (closeSource) {
          try {
            source.QR();
          } catch (System.IO.IOException) {
          }
        }
      }
    }
    
    private void SendHttp2Body(IDataStream source, string sourceName, bool closeSource) {
      try {
        try {
          LogVerbose("Sending Body", "Info");
          int read = 0;
          byte[] buffer = null;

          // The buffer size comes from bic.Y(), and each read is passed to bic.nQ with false. The
          // caller sends the final call with true once all sources are done.
          buffer = new byte[bic.Y()];
          while ((read = source.L(buffer, 0, buffer.Length)) > 0) {
            if (!(bja < 3)) {
              LogTrace(DataUtil.hU(DataUtil.k(8,buffer,0,read,true)),"RequestBody");
            }
            bic.nQ(buffer, 0, read, false);
          }
        } catch (System.Exception ex) {
          string message = "Cannot upload " + sourceName + ": " + BleException.MessageOf(ex);
          throw (new BleException(ex, 151, message));
        }
      } finally {
        if (closeSource) {
          try {
            source.QR();
          } catch (System.IO.IOException) {
          }
        }
      }
    }

    /// <summary>
    /// Returns the second token of the status line; for example, "HTTP/1.1 404 Not Found" gives
    /// "404". Any failure, including a null line or a line with one token, becomes error 163, and
    /// the message quotes the line when it is not null.
    /// </summary>
    protected internal string ParseStatusCode(string statusLine) {
      try {
        Tokenizer tokens = new Tokenizer(statusLine);
        tokens.Y();
        return tokens.Y();
      } catch (System.Exception) {
        string message = "Http protocol error. Cannot parse status line";
        if (statusLine != null) {
          message = message + " \"" + statusLine + "\"";
        }
        message = message + ".";
        throw (new BleException(163, message));
      }
    }

    /// <summary>
    /// Returns the text that follows the first occurrence of the code plus one separator character;
    /// for example, "HTTP/1.1 404 Not Found" gives "Not Found". Any failure gives an empty string
    /// instead of an exception.
    /// </summary>
    protected internal string ParseStatusReason(string statusLine) {
      try {
        Tokenizer tokens = new Tokenizer(statusLine);
        tokens.Y();
        string code = tokens.Y();
        return DataUtil.JJ(statusLine, (statusLine.IndexOf(code, StringComparison.Ordinal) + code.Length + 1));
      } catch (System.Exception) {
        return "";
      }
    }

    /// 
    /// <summary>
    /// Lets subclasses modify header text before it is logged.
    /// </summary>
    /// 
    protected internal virtual string ModifyHeaders(string headers) {
      return headers;
    }

    /// <summary>
    /// Runs the HTTP/1.x receive loop. Each pass reads a status line in line mode, then lets
    /// FireDataIn consume headers (bgs 1) until it moves to body (2) or done (3). A 1xx reply other
    /// than 101 makes FireDataIn reset bgs to 0, so the loop reads the next status line. After that
    /// the method waits for the body to complete and reports truncated bodies.
    /// </summary>
    private void ReadResponse(System.Exception sendError) {
      try {
        socketCore.BP(true);
        bgs = 0;
        SetReceiveMode(true,0);
        while (this.IsConnected() && bgs == 0) {
          LogVerbose("Response Received", "Info");
          bho = this.SendCommand(0,GetHttpErrorEncoding());
          try {
            string code = ParseStatusCode(this.bho);
            string reason = ParseStatusReason(this.bho);
            RaiseStatusLine(this.GetHttpVersion(),Int32.Parse(code.Trim()),reason);
            LogVerbose("Status Line: " + this.bho, "Info");
          } catch (System.Exception) {
            // A status line that does not parse is treated as the start of a raw body: it is
            // delivered through FireDataIn, everything up to the close is read, and error 163 is
            // thrown.
            bgs = 2;
            T = 1;
            SetSingleLineMode(false);
            this.FireDataIn(DataUtil.JC(this.bho + "\r\n", GetHttpErrorEncoding()), false);
            SetEncryptionKey(EmptyBytes.h);
            SetReadEnabled(true);

            while (IsConnected() && bgs == 2) WaitRemaining();
            throw (new BleException(163, "Http protocol error. Cannot parse response code in \"" + response + "\"."));
          }
          bho = this.response;
          bil.H();
          bis.Clear();
          bgs = 1;
          SetReadEnabled(true);

          while (IsConnected() && bgs == 1) {
            WaitRemaining();
          }
        }
        // An error stored in cro while reading is thrown here only when sending succeeded;
        // otherwise the send error takes precedence below.
        if ((sendError == null) && cro != null) throw (cro);
        while (IsConnected()) {
          // The response is complete at bgs 3. For HEAD (action 3) it is also complete as soon as
          // the body phase starts, because no body follows even when Content-Length is present.
          if (bgs == 3 || (bgr == 3 && bgs == 2)) {
            break;
          }
          WaitRemaining();
        }

        // When the connection closed before completion, chunked states 2 and 3 give 164 and
        // Content-Length with n bytes still missing gives 165. A body read until close (bgt 0) is
        // not an error.
        if (bgs != 3 && !(bgr == 3 && bgs == 2)) {
          if (bgt == 3 || bgt == 2) {
            throw (new BleException(164, "Connection was closed before all chunked data was received. Chunked data is incomplete."));
          } else if ((bgt == 1) && n > 0) {
            throw (new BleException(165, "Connection was closed before all data was received. Http response data is incomplete."));
          }
        }
        LogVerbose("Transfer Complete", "Info");
        LogInfo("Response: " + bho + ", " + bgu.ToString() + " Bytes Transferred");
        // A send error is rethrown only when no status line was received; otherwise the server's
        // status decides the outcome through CheckResponseStatus.
        if (sendError != null && DataUtil.hZ(bho)) {
          throw (new BleException(sendError));
        }
        CheckResponseStatus();
      } finally {
        SetReadEnabled(false);
        socketCore.BP(false);
        int code = -1;
        try {
          code = Int32.Parse(ParseStatusCode(bho).Trim());
        } catch (System.Exception) {

        }
        // CheckResponseStatus throws for 401 and 407, which skips the EndTransfer after this
        // finally block. Raising it here keeps StartTransfer and EndTransfer paired for those
        // codes when no redirect is pending.
        if ((code == 401 || code == 407) && g.Length == 0) {
          this.RaiseEndTransfer(1);
        }
      }
      if (this.g.Length == 0) {
        this.RaiseEndTransfer(1);
      }
    }

    /// <summary>
    /// Turns the stored status line into exceptions. Error 160 is thrown when a server or proxy
    /// challenge arrived but that scheme is 3 (none). Error 151 is thrown when a Range request did
    /// not get 206. Any code that is neither 2xx nor 101 gives 151, or 157 for 407. ExecuteRequest
    /// catches 151 and 157 to try a redirect or an authentication retry.
    /// </summary>
    private void CheckResponseStatus() {
      string code = ParseStatusCode(bho);
      if (bhu.Length > 0 && base.Q == 3) {
        throw (new BleException(160, "Server requires authentication and AuthScheme was set to authNone."));
      }
      if (this.bhv.Length > 0 && this.bio.G() == 3) {
        throw (new BleException(160, "Server requires proxy authentication and proxy AuthScheme was set to authNone."));
      }
      if (this.big.Length > 0 && !code.Equals("206")) {
        string message = "HTTP protocol error. " + code + " " + this.ParseStatusReason(this.bho);
        throw (new BleException(151, message));
      }
      if (!code.StartsWith("2", StringComparison.Ordinal) && !code.Equals("101")) {
        // For GET and HEAD, 304 and 305 clear the redirect location, so HandleRedirect does not
        // follow them.
        if ((this.bgr == 1 || this.bgr == 3) && (code.Equals("304") || code.Equals("305"))) {
          this.g = "";
        }
        // A 303, or a 302 with GetOn302Redirect (bhf), turns the follow-up into GET: the action
        // becomes 1, post data is dropped, a non-GET method override is removed, and the upload
        // stream is released (closed first when CloseStreamAfterTransfer is on).
        if (code.Equals("303") || (code.Equals("302") && this.bhf)) {
          bgr = 1;
          bif = EmptyBytes.h;
          if (fr.Length > 0 && !DataUtil.Jk(fr,"GET")) {
            SetMethodOverride("");
          }
          if (closeStreamAfterTransfer && base.P != null) {
            try {
              base.P.QR();
            } catch (System.IO.IOException) {
            }
          }
          base.P = null;
        }
        // The message repeats everything after the first space of the status line; for example,
        // "HTTP/1.1 404 Not Found" gives "HTTP protocol error. 404 Not Found.".
        string error = "HTTP protocol error. " + DataUtil.JJ(bho,bho.IndexOf(' ') + 1) + ".";
        if (code.Equals("407")) throw (new BleException(157, "Proxy error: " + error));
        throw (new BleException(151, error));
      }
    }

    /// <summary>
    /// Parses radix 10 for Content-Length and radix 16 for chunk sizes. A negative value and any
    /// parse failure both become error 151. For example, "ff" in radix 16 gives 255, while "-1"
    /// throws.
    /// </summary>
    private long ParseLength(string text, int radix) {
      try {
        long value = (radix != 10) ? System.Convert.ToInt64(text, radix) : Int64.Parse(text);
        if (value >= 0) {
          return value;
        }
      } catch (System.Exception) {
      }
      string message = "HTTP protocol error. Value " + text + " not valid.";
      throw (new BleException(151, message));
    }

    /// <summary>
    /// An empty challenge is ignored. Any other challenge sets O, which keeps BuildRequestText from
    /// sending "Connection: close" during the handshake. For NTLM and Negotiate, the first token
    /// becomes the scheme name bhw and the second token, when present, becomes bhx, or empty when
    /// absent. For example, "Negotiate abc" gives bhw "Negotiate" and bhx "abc".
    /// </summary>
    private void ParseAuthChallenge(string challenge) {
      if (challenge.Length == 0) {
        return;
      }
      this.O = true;
      string lower = challenge.ToLower(System.Globalization.CultureInfo.InvariantCulture);
      if (lower.StartsWith("ntlm", StringComparison.Ordinal) || lower.StartsWith("negotiate", StringComparison.Ordinal))
      {
        Tokenizer tokens = new Tokenizer(challenge);
        this.bhw = tokens.Y();
        if (tokens.w()) {
          this.bhx = tokens.Y();
        } else {
          this.bhx = "";
        }
      }
    }

    // Parses headers received from the server, updates the header list and fires corresponding events
    private void ProcessHeader(string name, string value) {
      // Every header is stored and announced first, subject to MaxHeaders. The name is then
      // lower-cased and matched by prefix, so each header triggers at most one of the branches
      // below.
      StoreResponseHeader(name, value);
      name = name.ToLower(System.Globalization.CultureInfo.InvariantCulture);
      // HTTP/2 and the platform path deliver status as ":status", so bho is rebuilt from the code
      // and HttpStatusText; for example, "200" gives "HTTP/2.0 200 " followed by the reason text.
      if (name.Equals(":status")) {
        int code = Int32.Parse(value.Trim());
        string reason = HttpStatusText.QI(code);
        bho = "HTTP/" + this.GetHttpVersion() + " " + value + " " + reason;
        RaiseStatusLine(GetHttpVersion(), code, reason);
      }
      else if (name.StartsWith("location", StringComparison.Ordinal) && bhg != 0) {
        try {
          if (ParseStatusCode(bho).StartsWith("3", StringComparison.Ordinal)) this.g = value;
        } catch (BleException) {
        }
      }
      else if (name.StartsWith("www-authenticate", StringComparison.Ordinal)) {
        // A WWW-Authenticate value is taken only when it matches AuthScheme; scheme 7 accepts any
        // of them. A later matching header overwrites an earlier one. Digest challenges go to bia,
        // and Basic, NTLM and Negotiate go through ParseAuthChallenge.
        string lower = value.ToLower(System.Globalization.CultureInfo.InvariantCulture);
        if ((base.Q == 7 || base.Q == 0) && lower.IndexOf("basic", StringComparison.Ordinal) > -1) {
          this.bhu = value;
          ParseAuthChallenge(bhu);
        } else if ((base.Q == 7 || base.Q == 1) && lower.IndexOf("digest", StringComparison.Ordinal) > -1) {
          this.bhu = value;
          bia.N(bhu);
        } else if ((base.Q == 7 || base.Q == 4) && lower.IndexOf("ntlm", StringComparison.Ordinal) > -1) {
          this.bhu = value;
          ParseAuthChallenge(bhu);
        }
        else if ((base.Q == 7 || base.Q == 5) && lower.IndexOf("negotiate", StringComparison.Ordinal) > -1) {
          this.bhu = value;
          ParseAuthChallenge(bhu);
        }
        else if (Ou && base.Q == 5 && DataUtil.hZ(this.bhu) && lower.IndexOf("ntlm", StringComparison.Ordinal) > -1) {
          this.bhu = value;
          if (h.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("negotiate", StringComparison.Ordinal)) this.h = "";
          ParseAuthChallenge(bhu);
        }
      } else if (name.StartsWith("proxy-authenticate", StringComparison.Ordinal)) {
        // Proxy challenges are matched against ProxyAuthScheme. Scheme 6 accepts any challenge,
        // and scheme 4 accepts either NTLM or Negotiate.
        int proxyScheme = bio.G();
        string lower = value.ToLower(System.Globalization.CultureInfo.InvariantCulture);
        if ((proxyScheme == 6 || proxyScheme == 0) && lower.IndexOf("basic", StringComparison.Ordinal) > -1) {
          this.bhv = value;
          ParseAuthChallenge(bhv);
        } else if ((proxyScheme == 6 || proxyScheme == 1) && lower.IndexOf("digest", StringComparison.Ordinal) > -1) {
          this.bhv = value;
          bib.N(bhv);
        } else if ((proxyScheme == 6 || proxyScheme == 4) && (lower.IndexOf("ntlm", StringComparison.Ordinal) > -1 || lower.IndexOf("negotiate", StringComparison.Ordinal) > -1)) {
          this.bhv = value;
          ParseAuthChallenge(bhv);
        }
      } else if (l && name.StartsWith("content-encoding", StringComparison.Ordinal)) {
        string lower = value.ToLower(System.Globalization.CultureInfo.InvariantCulture);
        if (lower.IndexOf("gzip", StringComparison.Ordinal) > -1) {
          bit.G("gzip");
        } else if (lower.IndexOf("deflate", StringComparison.Ordinal) > -1) {
          bit.G("deflate");
        }
      } else if (name.StartsWith("content-length", StringComparison.Ordinal) && bgt == 0) {
        try {
          n = ParseLength(value.Trim(),10);
          bli[1].t = n;
          bgt = 1;
        } catch (BleException ex) {
          BJ(ex);
          try {
            ChangeConnection(false);
          } catch (BleException) {}
          j(ex);
        }
      } else if (name.StartsWith("transfer-encoding", StringComparison.Ordinal)) {
        if (DataUtil.Jk(value.Trim(), "chunked")) bgt = 2;
      } else if (name.StartsWith("content-type", StringComparison.Ordinal)) {
        // Parameters after ';' are dropped; for example, "text/html; charset=utf-8" is stored as
        // "text/html".
        int separator = value.IndexOf(";", StringComparison.Ordinal);
        if (separator == -1) {
          separator = value.Length;
        }
        ft = DataUtil.vv(value, 0, separator);
      } else if (name.StartsWith("set-cookie", StringComparison.Ordinal)) {
        // Cookie.G returning null skips the cookie without an error.
        Cookie cookie = Cookie.G(value);
        if (cookie != null) {
          AddCookie(cookie);
        }
      }
    }

    ///<summary>
    ///This event is fired when data is received.
    ///</summary>
    public override void FireDataIn(byte[] data,bool lineComplete) {
      // With reduceMemoryAllocation the buffer can be larger than the data, so reducedBufferSize
      // supplies the valid length.
      int length = reduceMemoryAllocation ? reducedBufferSize : data.Length;
      // Only when both the requested and the negotiated version are 2.0 do raw bytes go to the
      // HTTP/2 layer, which answers through HandleProtocolEvent. After a fallback to 1.1 they are
      // parsed here.
      if (M.Equals("2.0") && bhq.Equals("2.0")) {
        bic.H(data, length, lineComplete);
      }
      else {
        switch (bgs) {
          // bgs 1 means reading headers: each complete line is one header, and an empty line ends
          // the header block.
          case 1:
            if (length > 0) {
              bil.k(data,0,length).z(EmptyBytes.Q);
              string line = DataUtil.vw(data,0,length);
              string name = HeaderParser.w(line);
              string value = HeaderParser.Y(line);
              LogTrace(line,"ResponseHeaders");
              ProcessHeader(name,value);
            } else {
              try {
                // An empty status line, or a 1xx code other than 101 (for example 100 Continue),
                // discards this header block: bgt and bgs are reset so ReadResponse reads the next
                // status line.
                if (bho.Length == 0 || ParseStatusCode(bho).StartsWith("1", StringComparison.Ordinal) && !ParseStatusCode(bho).StartsWith("101", StringComparison.Ordinal)) {
                  bgt = 0;
                  bgs = 0;
                  SetReadEnabled(false);
                  return;
                }
              } catch (BleException ex) {
                BJ(ex);
              }
              int code = Int32.Parse(ParseStatusCode(bho).Trim());
              // bhs suppresses Transfer events for 401 and 407 bodies unless
              // FireTransferForProxyAuthErrors (bgy) is on. Those bodies are usually only an error
              // page before the retry.
              bhs = (code == 401 || code == 407) && !bgy;
              // No body follows for Content-Length 0, 204, 304 or 101, so the state jumps to done
              // (3) and the socket returns to line mode.
              if ((bgt == 1 && n == 0)
                  || (code == 204 || code == 304)
                  || code == 101) {
                if (bgt == 1 && n == 0 && bgx) RaiseStartTransfer(1);
                bgs = 3;
                SetReceiveMode(true, 0);
              } else {
                bgs = 2;
                if (this.g.Length == 0) {
                  bool toFile = WaitShort();
                  // Only 200, 201 and 206, or any status for a Range request, may be written to
                  // the local file. Other responses are kept in memory, so an error page does not
                  // overwrite the file.
                  if (code != 200 && code != 201 && code != 206 && big.Length == 0) {
                    toFile = false;
                  }
                  if (toFile) {
                    T = 2;
                    if (base.X.Length != 0) {
                      try {
                        l(GetAppendOffset());
                      } catch (BleException ex) {
                        j(ex);
                        BJ(ex);
                      }
                    }
                  }
                  else {
                    T = 1;
                  }
                  RaiseStartTransfer(1);
                }
                // A non-chunked body is read in blocks of at most the maximum line length; for
                // example, with n = 500 and a maximum of 16384 the next read asks for 500 bytes.
                // Without a Content-Length it reads full blocks until the connection closes. A
                // chunked body stays in line mode for its size line.
                if (bgt != 2) { //not chunked
                  if (bgt == 1 && n < GetMaxLineLength()) {
                    SetReceiveMode(false, n);
                  } else {
                    SetReceiveMode(false, GetMaxLineLength());
                  }
                }
              }
            }
            break;
          case 2:
            // Chunk size line: extensions after ';' are removed and the size is parsed as
            // hexadecimal, so "1a;x=y" gives 26. Size 0 moves to trailers (bgt 4); any other size
            // reads exactly that many bytes (bgt 3).
            if (bgt == 2 & lineComplete) { //chunked encoding
              if (length > 0) {
                try {
                  string sizeLine = DataUtil.vw(data,0,length).Trim();
                  if (!(bja < 3)) {
                    LogTrace(sizeLine,"ResponseBody");
                  }
                  int separator = sizeLine.IndexOf(";", StringComparison.Ordinal);
                  if (separator > 0) {
                    sizeLine = DataUtil.vv(sizeLine, 0, separator);
                  }
                  n = ParseLength(sizeLine, 16);
                  if (n == 0) {
                    bgt = 4;
                  }
                  else {
                    bgt = 3;
                    SetReceiveMode(false, n);
                  }
                } catch (BleException ex) {
                  try {
                    ProcessConnection(false, false);
                  } catch (BleException) { }
                  j(ex);
                }
              } else {
                // An empty size line is a framing error: 164 is fired as an Error event and also
                // passed to j.
                BleException error = new BleException(164,"Illegal or missing hexadecimal sequence in chunked-encoding.");
                FireError(error.ErrorCode(), error.ErrorMessage());
                j(error);
              }
            } else if (bgt == 4) { //trailer http headers after chunked data
              if (length > 0) {
                bil.k(data,0,length).z(EmptyBytes.Q);
                string line = DataUtil.vw(data,0,length);
                string name = HeaderParser.w(line);
                string value = HeaderParser.Y(line);
                LogTrace("Header: " + line,"ResponseHeaders");
                if (this.g.Length == 0) {
                  StoreResponseHeader(name, value);
                }
              } else {
                bgs = 3;
              }
            } else if (bgt == 5) {
              n -= (int) System.Math.Min(length, n);
              if (length == 1) {
                bin[1 - (int) n] = data[0];
              }
              if (length > 1) {
                bin[0] = data[0];
                bin[1] = data[1];
              }
              ProcessChunkState();
            } else {
              if (this.g.Length == 0) {
                int count = length;
                // For Content-Length and in-chunk data, n is reduced by the bytes counted, so
                // ProcessChunkState can see when the block is finished.
                if (bgt == 3 || bgt == 1) {
                  count = (int) System.Math.Min(count, n);
                  n = n - count;
                }
                int received = count;
                // When decompression is active and bit.H returns false, only the chunk state is
                // advanced and nothing is delivered for this read.
                if (this.bit.e() != null) {
                  if (!this.bit.H(data, 0, length)) {
                    ProcessChunkState();
                    return;
                  }
                  data = this.bit.q();
                  length = bit.k();
                  if (!reduceMemoryAllocation && !(data.Length == length)) {
                    data = this.bit.j();
                  }
                }
                // bgu counts raw received bytes (BytesTransferred), while bgv counts delivered
                // bytes, which differ after decompression.
                bgu += received;
                bgv += data.Length;
                if (!(bja < 3)) {
                  LogTrace(DataUtil.JA(data, length),"ResponseBody");
                }
                if (T == 1) {
                  count = length;
                  if (H > 0) {
                    count = System.Math.Min(count, (int) (H - bim.l()));
                  }
                  if(count>0){
                    bim.k(data, 0, count);
                  }
                  if (reduceMemoryAllocation) bjb = length;
                  if(!bhs && length > 0) RaiseTransferEvent(1, bgu, data);
                } else if (T == 2) {
                  try {
                    this.j(data, 0, length, EmptyBytes.h);
                    if(!bhs && length > 0) RaiseTransferEvent(1, bgu, EmptyBytes.h);
                  } catch (BleException ex) {
                    T = 0;
                    j(ex);
                    BJ(ex);
                  }
                }
              } else {
                // While a redirect is pending the body is read and counted but neither stored nor
                // announced, so the next request starts with clean transferred data.
                if (bgt == 3 || bgt == 1) {
                  n = n - ((int) System.Math.Min(length,n));
                }
                bgu += length;
                bgv += length;
                if (!(bja < 3)) {
                  LogTrace(DataUtil.JA(data, length),"ResponseBody");
                }
              }
              ProcessChunkState();
            }
            break;
        }
      }
    }

    /// 
    /// <summary>
    /// Handles header, completion, data and trailer events from the HTTP/2 connection.
    /// </summary>
    /// 
    public void HandleProtocolEvent(int kind,object payload) {
      // kind 0 carries one name/value pair, which is recorded in TransferredHeaders and processed
      // like an HTTP/1.x header.
      if (kind == 0) // header
      {
        string name = (string)((ObjectList)payload)[0];
        string value = (string)((ObjectList)payload)[1];
        byte[] headerBytes = DataUtil.ho(name + ":" + value);
        bil.A(headerBytes).z(EmptyBytes.Q);
        if (!(bja < 3)) {
          LogTrace(DataUtil.hU(headerBytes),"ResponseHeaders");
        }
        ProcessHeader(name,value);
      } else if (kind == 1) // done
      {
        // kind 1 marks the end of the headers. It uses the same no-body and file-or-memory
        // decisions as FireDataIn, except that only 200 and 206 are allowed to go to the file
        // here.
        LogVerbose("Response: " + bho, "Info");
        int code = Int32.Parse(ParseStatusCode(bho).Trim());
        bhs = (code == 401 || code == 407) && !bgy;
        if ((bgt == 1 && n == 0)
            || (code == 204 || code == 304)
            || code == 101) {
          if (bgt == 1 && n == 0 && bgx) RaiseStartTransfer(1);
          bgs = 3;
        }
        if (this.g.Length == 0) {
          bool toFile = WaitShort();
          if (code != 200 && code != 206 && big.Length == 0) {
            toFile = false;
          }
          if (toFile) {
            T = 2;
            if (base.X.Length != 0) {
              try {
                l(GetAppendOffset());
              } catch (BleException ex) {
                j(ex);
                BJ(ex);
              }
            }
          }
          else {
            T = 1;
          }
          RaiseStartTransfer(1);
        }
      } else if (kind == 2) // data
      {
        // kind 2 carries body data, passed through bit when decompression is active. bgu counts
        // raw bytes, and bgv counts decoded bytes, or raw bytes when decoding produced nothing.
        byte[] data = (byte[])payload;
        if (this.g.Length == 0) {
          int rawLength = data.Length;
          int length = data.Length;
          if (this.bit.e() != null) {
            this.bit.H(data, 0, data.Length);

            data = this.bit.q();
            length = this.bit.k();
            if (!reduceMemoryAllocation && !(data.Length == length)) {
              data = this.bit.j();
            }
          }
          if (!(bja < 3)) {
            LogTrace(DataUtil.JA(data, length), "ResponseBody");
          }
          bgu += rawLength;
          bgv += (this.bit.e() != null && length > 0) ? length : rawLength;
          if (T == 1) {
            int count = length;
            if (H > 0) {
              count = System.Math.Min(count, (int) (H - bim.l()));
            }
            if (count > 0) {
              this.bim.k(data, 0, count);
            }
            if (reduceMemoryAllocation) bjb = length;
            if(!bhs && length > 0) RaiseTransferEvent(1, bgu, data);
          } else if (T == 2) {
            try {
              j(data, 0, length, EmptyBytes.h);
              if(!bhs && length > 0) RaiseTransferEvent(1, bgu, EmptyBytes.h);
            } catch (BleException ex) {
              T = 0;
              j(ex);
              BJ(ex);
            }
          }
        } else {
          bgu += data.Length;
          bgv += data.Length;
        }
      } else if (kind == 3) // trailers
      {
        // kind 3 completes the response: setting bgs to 4 releases the wait loop in
        // SendHttp2Request.
        this.bgs = 4;
        LogVerbose("Response Received", "Info");
        LogInfo("Response:" + bho + ", " + GetTransferredData().Length.ToString() + " Bytes Transferred");
        RaiseEndTransfer(1);
      }
    }

    /// <summary>
    /// Chooses the next read after body bytes. An in-chunk state (3) at n = 0 switches to the
    /// 2-byte terminator (5). Content-Length (1) at n = 0 completes the response. A complete
    /// terminator is compared with EmptyBytes.Q, raising 164 on mismatch, and then returns to size
    /// lines (2). In every other case reads shrink to n once n drops below the maximum line length.
    /// </summary>
    private void ProcessChunkState() {
      switch (bgt) {
        case 3:
          if (n == 0) {
            bgt = 5;
            n = 2;
            bin = new byte[2];
            SetReceiveMode(false, 2);
          } else if (n < GetMaxLineLength()) {
            SetReceiveMode(false, n);
          }
          break;
        case 1:
          if (n == 0) {
            bgs = 3;
            SetReceiveMode(true, 0);
          } else if (n < GetMaxLineLength()) {
            SetReceiveMode(false, n);
          }
          break;
        case 5:
          if (n == 0) {
            if (!ByteBuffer.Y(bin, EmptyBytes.Q)) {
              BleException error = new BleException(164,"Malformed encoding found in chunked-encoding.");
              FireError(error.ErrorCode(),error.ErrorMessage());
              j(error);
            }
            bgt = 2;
            SetReceiveMode(true, 0);
          } else if (n < GetMaxLineLength()) {
            SetReceiveMode(false, n);
          }
          break;
      }
    }

    // switches the socket between line mode and fixed-length reads
    protected internal void SetReceiveMode(bool lineMode, long length) {
      // Reading is paused while the mode changes, so no data is delivered under a half-changed
      // mode, and the previous enabled state is restored afterwards. Line mode passes EmptyBytes.Q
      // to SetEncryptionKey and block mode passes EmptyBytes.h, and the length goes to
      // socketCore.Bs.
      bool readEnabled = GetReadEnabled();
      SetReadEnabled(false);
      this.SetSingleLineMode(lineMode);
      SetEncryptionKey(lineMode ? EmptyBytes.Q : EmptyBytes.h);
      socketCore.Bs((int) length);
      SetReadEnabled(readEnabled);
    }

    // clears the request state
    protected internal virtual void GetConnectionTimeout() {
      // Called by action 4 and by ReadProxySettings; it is virtual, so a subclass can add its own
      // clean-up around ResetRequestState.
      ResetRequestState();
    }

    private long GetAppendOffset() {
      // Returns a non-zero offset only when Append (e) is on and file.S() is true; otherwise it
      // returns 0. Any exception while inspecting base.X also gives 0.
      if (this.e) {
        try {
          AddressParser file = new AddressParser(base.X);
          return file.S() ? file.d() : 0;
        } catch (System.Exception) {
          return 0;
        }
      }
      return 0;
    }

    /// 
    /// <summary>
    /// Clears request headers and settings to their default values.
    /// </summary>
    /// 
    private void ResetRequestState() {
      // With PreserveConnection (bgw) the URL target and the HTTP/2 and HTTP/3 connection state
      // are kept. Everything tied to a single request is cleared: body, headers, range, method
      // override, redirect, status, challenges, proxy authorization, cookies and response headers.
      if (!bgw) {
        bid = v;
        bhb = bie;
        bhc = "";
      }
      bif = EmptyBytes.h;
      fS = big = g = fr = base.X = blf = bho = bhn = bhm = bhl = q = bhk = bhi = ft = bih = bhd = bha = "";

      bia.k();
      bib.k();
      // NTLM and Negotiate keep O set from the start, because their handshake needs one persistent
      // connection.
      O = (base.Q == 4 ||
           base.Q == 5);
      bhv = bhu = bhx = "";
      bht = 0;
      bio.j("");
      bio.A("");
      bio.P = "";

      // The user name and password survive only when biz exists, biz.d()
      // (KerberosAutoRefreshToken) is true and PreAuthenticate (bhy) is on. In every other case
      // they are cleared with the request.
      if (!(this.biz != null && this.biz.d()) || !bhy)
      {
        d = bhh = "";
      }
      h = "";
      bik.Clear();
      bis.Clear();

      if (!bgw) {
        bic.TF();
        if(this.F != null) this.F.G();
      }

      this.bit.H();
    }

    /// <summary>
    /// Compresses at most once per request and caches the result in bit. The first call feeds post
    /// data plus the upload stream (or the attached file) to bit.G together with the chunked flag;
    /// later calls, for example the header's length and then the send, reuse bit.Y(). The source is
    /// closed here only for non-chunked uploads. Failures fire error 305 and are rethrown.
    /// </summary>
    private IDataStream GetCompressedStream() {
      if (this.bit.Y() == null) {
        try {
          IDataStream source = base.P;
          bool closeSource = closeStreamAfterTransfer;
          if (source == null && !DataUtil.hZ(this.blf)) {
            source = new StreamAdapter(new FileReadStream(blf));
            closeSource = true;
          }
          try {
            bit.G(this.bif, source, this.V);
          } finally {
            if (closeSource && V == false) {
              try {
                source.QR();
              } catch (System.Exception) {
              }
            }
          }
        } catch (System.Exception ex) {
          BleException error = new BleException(ex, 305, "Failed to compress the post data: " + BleException.MessageOf(ex));
          FireError(error.ErrorCode(), error.ErrorMessage());
          throw (error);
        }
      }
      return bit.Y();
    }

    /// <summary>
    /// A BleException (such as 305) propagates, any other exception gives 0, and a null stream also
    /// gives 0.
    /// </summary>
    private int GetCompressedLength() {
      try {
        IDataStream stream = this.GetCompressedStream();
        return stream == null ? 0 : stream.Qy();
      } catch (BleException) {
        throw;
      } catch (System.Exception) {
        return 0;
      }
    }

    ///<summary>
    ///(read-only) The action currently being performed.
    ///</summary>
    public virtual int GetActionKind() {
      // Returns 0 when idle. While an action runs it returns that action's number (1 GET, 2 POST,
      // 3 HEAD, 4 reset, 5 PUT, 6 DELETE); the number is cleared in ExecuteRequest's finally
      // block.
      return bgr;
    }

    // Resets internal retrieval variables (used during multiple requests)
    internal override void ResetState() {
      // Resets only the counters of a single attempt: remaining body length, byte totals, framing
      // and destination. ExecuteRequest calls it at the top of each redirect or authentication
      // retry.
      base.ResetState();
      n = 0;
      bgu = 0;
      bgv = 0;
      bgt = 0;
      T = 0;
      if (bij != null) {
        bij.S();
      }
    }

    /// <summary>
    /// Returns true when ExecuteRequest should resend to g. FollowRedirects 1 follows any location;
    /// 2 follows only when the scheme is unchanged, and ParseUrl works on copies, so the current
    /// fields stay intact; any other value never follows. RedirectCheck can veto. With
    /// MaxRedirectAttempts 20, twenty redirects are followed and the twenty-first records error
    /// 310.
    /// </summary>
    private bool HandleRedirect(int attemptsLeft) {
      if (this.g.Length != 0) {
        bool follow = false;
        switch (bhg) {
          case 1:
            follow = true;
            break;
          case 2:
            string[] scheme = new string[] { bhb };
            string[] host = new string[] { bhc };
            int[] port = new int[] { bid };
            string[] path = new string[] { this.bhd };
            string[] user = new string[] { bhh };
            string[] password = new string[] { d };
            ParseUrl(g, scheme, host, path, user, password, port, true);
            follow = DataUtil.Jk(bhb, scheme[0]);
            break;
          default:
            follow = false;
            break;
        }
        if (follow) {
          if (attemptsLeft > 0) {
            bool[] accept = new bool[] { true };
            RaiseRedirectCheck(this.g, accept);
            if (accept[0]) {
              j(null);
              ApplyUrl(this.g, true);
              WaitRemaining();
            }
            return accept[0];
          } else {
            j(null);
            j(new BleException(310, "There were too many redirects."));
            return false;
          }
        }
      } else {
        string code = "";
        try {
          code = ParseStatusCode(bho);
        } catch (System.Exception) {
        }
        // A 3xx other than 304 or 305 for GET, HEAD or POST without a Location header is passed to
        // j as error 151, because a followed redirect needs a target.
        if (bhg != 0 && (bgr == 1 || bgr == 3 || bgr == 2)
            && ((code.StartsWith("3", StringComparison.Ordinal) && !code.Equals("304")) && !code.Equals("305"))) {
          j(null);
          j(new BleException(151, "HTTP protocol error. Expected header 'redirectlocation' was not found."));
        }
      }
      return false;
    }

    /// <summary>
    /// Decides whether to resend after a challenge. The server challenge takes priority, and the
    /// proxy challenge is used only when no server challenge is stored. Digest retries only while
    /// bht, the retry count, is 0. For NTLM and Negotiate a proxy retry happens when no proxy
    /// authorization is built or a token arrived, and the connection closes if the proxy sent
    /// "Proxy-Connection: close". A server retry keeps the connection open unless
    /// NtlmAuthenticator.f(h) is true.
    /// </summary>
    private bool HandleAuthChallenge(bool[] closeConnection) {
      bool retry = false;
      if (bhu.Length != 0 || bhv.Length != 0) {
        bool proxy = bhu.Length == 0;
        string challenge = proxy ? bhv.ToLower(System.Globalization.CultureInfo.InvariantCulture) : bhu.ToLower(System.Globalization.CultureInfo.InvariantCulture);
        int scheme = proxy ? bio.G() : base.Q;
        switch (scheme) {
          case 0:
          case 2:
          case 6:
            break;
          case 1:
            if (challenge.StartsWith("digest", StringComparison.Ordinal)) {
              if (bht == 0) {
                j(null);
                retry = true;
              }
            }
            break;
          case 4:
          case 5:
            if (challenge.StartsWith("ntlm", StringComparison.Ordinal) || challenge.StartsWith("negotiate", StringComparison.Ordinal)) {
              if (proxy) {
                if (bio.P.Length == 0 || bhx.Length != 0) {
                  j(null);
                  retry = true;
                }
                HttpHeader header = HeaderParser.k(bis, "Proxy-Connection");
                closeConnection[0] = (header != null && DataUtil.Jk(header.k(), "close"));
              } else if (h.Length == 0 || bhx.Length != 0) {
                if (!NtlmAuthenticator.f(h)) {
                  j(null);
                  retry = true;
                  closeConnection[0] = false;
                }
              }
            }
            break;
          case 7:
            break;
        }
      }
      return retry;
    }

    /// 
    /// <summary>
    /// This method is called internally by the component in response to method calls (such as GET or POST).
    /// </summary>
    /// 
    public virtual void ExecuteAction(int action) {
      // bht is reset after every action, even when it throws, so the next action starts its
      // authentication retries from zero.
      try {
        ExecuteRequest(action);
      } finally {
        bht = 0;
      }
    }

    /// 
    /// <summary>
    /// Performs a single HTTP action, following redirects and authentication challenges.
    /// </summary>
    /// 
    public void ExecuteRequest(int action) {
      // Action 0 does not run a request; it signals an interrupt instead.
      if (action == 0) {
        SignalInterrupted();
      } else {
        // Only one action can run at a time. bgr is cleared in the finally block, so after an
        // exception the component is usable again.
        if (bgr != 0) {
          throw (new BleException(143, "Busy performing other action."));
        }
        LogVerbose("URL: " + GetFullUrl(), "Info");
        LogTrace("UseFIPSCompliantAPI: " + EmptyBytes.crk.ToString(), "Info");
        bgr = action;
        int redirectsLeft = this.biv;
        bool closed = false;
        try {
          while (true) {
            ResetState();
            bis.Clear();
            bit.H();
            bho = "";
            g = "";
            ft = "";
            bgs = 0;
            bil.H();
            ClearTransferredData();
            try {
              // Authorization for server and proxy is rebuilt on every attempt except a reset, so
              // the digest nonce and NTLM token from the latest challenge are used.
              if (bgr != 4) {
                this.BuildAuthorization(true);
                BuildProxyAuthorization();
              }
              // A challenge that cannot be answered (no authorization could be built) is passed to
              // j as error 160 and nothing is sent.
              if (bgr != 4
                  && bhu.Length > 0 && this.h.Length == 0) {
                string message = "Server requires authentication but valid authorization credentials could not be found.";
                j(new BleException(160, message));
              } else if (bgr != 4
                         && bhv.Length > 0 && bio.P.Length == 0) {
                string message = "Server requires proxy authentication but valid proxy authorization credentials could not be found.";
                j(new BleException(160, message));
              } else {
                switch (bgr) {
                  case 1:
                    SendRequestByVersion("GET", false);
                    break;
                  case 2:
                    SendRequestByVersion("POST", true);
                    break;
                  case 5:
                    SendRequestByVersion("PUT", true);
                    break;
                  case 3:
                    SendRequestByVersion("HEAD", false);
                    break;
                  case 6:
                    SendRequestByVersion("DELETE", false);
                    break;
                  case 4:
                    this.GetConnectionTimeout();
                    return;
                }
              }
            } catch (BleException ex) {
              // Errors are passed to j instead of propagating, so the checks below still run and
              // can decide on a redirect or a retry through cro.
              j(new BleException((System.Exception)ex));
            }
            // When the status appears in RetryErrorCodes (a plain substring test),
            // AllowHTTPFallback is on and AuthScheme is 5, the Negotiate authorization is dropped
            // and bhu is set to "NTLM". BuildAuthorization then switches to NTLM if
            // AllowNTLMFallback is on.
            if (this.fx.Length > 0 && this.fx.Contains(ParseStatusCode(bho)) && this.OO && this.GetAuthScheme() == 5) {
              if (h.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("negotiate", StringComparison.Ordinal)) this.h = "";
              this.bhu = "NTLM";
            }
            // KeepAlive is honoured only when the server did not answer "Connection: close".
            bool keepAlive = u;
            if (keepAlive) {
              HttpHeader connection = HeaderParser.k(bis, "Connection");
              keepAlive = (connection == null || !DataUtil.Jk(connection.k(), "close"));
            }
            bool[] closeConnection = new bool[] { !keepAlive };
            bool repeat = false;
            bool authRetry = false;
            // Errors 151, 157 and 32000 try a redirect first and an authentication retry second. A
            // redirect resets bht, while an authentication retry increments it. Error 201 forces
            // the connection to close.
            if(cro != null)
            {
              switch (cro.ErrorCode())
              {
                case 151:
                case 157:
                case 32000:
                  if (HandleRedirect(redirectsLeft)) {
                    redirectsLeft--;
                    bht = 0;
                    repeat = true;
                  }
                  else if (HandleAuthChallenge(closeConnection)) {
                    bht++;
                    repeat = true;
                    authRetry = true;
                  }
                  break;
                case 201:
                  closeConnection[0] = true;
                  break;
              }
            }
            // A closed connection makes the loop wait until the socket and any firewall tunnel
            // have finished disconnecting. An explicit close disconnects here and always waits.
            closed = (!keepAlive && !closeConnection[0] && !authRetry);
            if (closeConnection[0]) {
              ProcessConnection(false, false);
              closed = true;
            }
            if (closed) {
              while (IsConnected() || (firewallSettings != null && firewallSettings.Y())) {
                WaitRemaining();
              }
            }
            if (!repeat) {
              break;
            }
          }
        } finally {
          // State for the whole action is cleared even after an exception: action, redirect
          // target, challenges and the compression cache. WaitForSendCompletion runs first when
          // the connection was closed.
          if (closed) {
            WaitForSendCompletion();
          }
          bgr = 0;
          RestoreMasterThread();
          this.g = "";
          bhu = "";
          bhv = "";
          bit.H();
          GetPendingBytes();
        }
        FN();
      }
    }

    /// 
    /// <summary>
    /// a string containing the URL that was used by the last request (which has been parsed into Host, Path, and so on)
    /// </summary>
    /// 
    public virtual string GetFullUrl() {
      // Returns the URL exactly as last applied, including a redirect target, not a string rebuilt
      // from the parsed parts.
      return this.bha;
    }

    /// 
    /// <summary>
    /// a string containing the URL that was used by the last request (which has been parsed into Host, Path, and so on)
    /// </summary>
    /// 
    public virtual void SetUrl(string url) {
      // A caller-supplied URL is never treated as a redirect, so it always picks the default port
      // from its own scheme and is allowed to repeat the previous URL.
      ApplyUrl(url, false);
    }

    /// <summary>
    /// Parses url into scheme, host, port and path, then updates the target. An empty URL restores
    /// the default scheme and port and clears host, path and credentials. A change of scheme, host
    /// or port closes the current connection. A change of host or port also clears stored
    /// challenges and, for a non-redirect URL, filters the cookies.
    /// </summary>
    private void ApplyUrl(string url, bool isRedirect) {
      int[] port = new int[1];
      string[] scheme = new string[] { "" };
      string[] host = new string[] { "" };
      string[] path = new string[] { "" };
      string[] user = new string[] { "" };
      string[] password = new string[] { "" };
      string previousHost = bhc;
      int previousPort = bid;
      if (url.Length == 0) {
        bha = "";
        bhb = bie;
        bhc = "";
        bid = v;
        bhd = "";
        bhh = "";
        d = "";
      } else {
        if (isRedirect) {
          // A redirect to the URL just requested closes the connection and throws 151 unless
          // AllowIdenticalRedirectURL (bix) is on, so a server cannot loop the client on one
          // address.
          if (bix == false && url.Equals(this.bha)) {
            ProcessConnection(false, false);
            string message = "Attempting to redirect to identical URL.  Aborting connection.";
            throw (new BleException(151, message));
          }
          // A redirect starts from the current scheme, host, port and path, so a relative Location
          // resolves against the request it came from.
          scheme[0] = this.bhb;
          host[0] = this.bhc;
          port[0] = this.bid;
          path[0] = this.bhd;
        } else {
          string upper = url.ToUpper(System.Globalization.CultureInfo.InvariantCulture);
          if (upper.StartsWith(this.fw + ":", StringComparison.Ordinal)) {
            v = 80;
          } else if (upper.StartsWith(this.fd + ":", StringComparison.Ordinal)) {
            v = 443;
          }

          port[0] = v;
          scheme[0] = this.bie;
        }
        this.bha = url;
        ParseUrl(url, scheme, host, path, user, password, port, isRedirect);
        bhd = path[0];
        bool connectionChanged = false;
        if (!(DataUtil.Jk(this.bhb, scheme[0]) && DataUtil.Jk(this.bhc, host[0])) || !(this.bid == port[0])) {
          ProcessConnection(false, false);
          connectionChanged = true;
        }
        if (scheme[0].Length > 0) {
          bhb = scheme[0];
        }
        if (host[0].Length > 0) {
          SetHost(host[0]);
        }
        if (port[0] != 0) {
          this.bid = port[0];
        }
        // Server digest state is reset when the connection changes, or on every new URL unless
        // ReuseDigest (C) is on. Proxy digest state is always reset.
        if (connectionChanged || !C) bia.k();
        bib.k();
        this.bhb = scheme[0];
        SetHost(host[0]);
        this.bid = port[0];
        // Credentials found in the URL replace the user name and password. A redirect with
        // FollowRedirects other than 1 replaces them as well, with empty values when the location
        // has none, so they are not carried to the redirect target.
        if ((isRedirect && this.bhg != 1) || user[0].Length > 0 || password[0].Length > 0) {
          bhh = user[0];
          d = password[0];
        }

        if (!isRedirect) {
          if (bid != previousPort || !DataUtil.Jk(bhc,previousHost))
          {
            GetSynchronizeEvents();
          }
        }
        if (bid != previousPort || !DataUtil.Jk(bhc,previousHost))
        {
          bhv = bhu = bhx = "";
        }
        // The authorization is precomputed without logging and the retry count is cleared, because
        // a new target starts a fresh handshake.
        this.BuildAuthorization(false);
        bht = 0;
      }
    }


    /// <summary>
    /// DataUtil.h parses the URL using EncodeQueryString (I), EncodeRedirectLocation (B), EncodeURL
    /// (this.Q) and default ports of 80 and 443. An IPv6 literal turns on UseIPv6, and the query is
    /// appended back onto the path; for example, path "/a" with query "x=1" gives "/a?x=1".
    /// </summary>
    private void ParseUrl(string url,string[] scheme,string[] host,string[] path,string[] user,string[] password,int[] port,bool isRedirect) {
      bool[] isIPv6 = new bool[1];
      string[] query = new string[] { "" };
      DataUtil.h(url,scheme,host,path,query,user,password,port,isIPv6,isRedirect,I,B,this.Q,fw,80,fd,443,FF(),bhe);
      if(isIPv6[0]){
        SetUseIPv6(true);
      }
      if (query[0].Length > 0) {
        path[0] += "?" + query[0];
      }
    }

    /// 
    /// <summary>
    /// a string containing the host contacted by the last request.
    /// </summary>
    /// 
    public string GetUrlHost() {
      return this.bhc;
    }

    private void SetHost(string host) {
      // With UseIDNs (A), a host for which DataUtil.kh is false is converted by DataUtil.j before
      // it is stored. Every other host is stored unchanged.
      if(A && !DataUtil.kh(host)){
        bhc = DataUtil.j(host);
      } else{
        bhc = host;
      }
    }

    /// 
    /// <summary>
    /// the port on the host contacted by the last request.
    /// </summary>
    /// 
    public int GetUrlPort() {
      return bid;
    }

    /// 
    /// <summary>
    /// the path on the host contacted by the last request.
    /// </summary>
    /// 
    public string GetUrlPathAndQuery() {
      return bhd;
    }

    /// 
    /// <summary>
    /// Data to be posted to the server when using the POST method.
    /// </summary>
    /// 
    public byte[] GetPostData() {
      return bif;
    }

    /// 
    /// <summary>
    /// Data to be posted to the server when using the POST method.
    /// </summary>
    /// 
    public void SetPostData(byte[] data) {
      // The data passes through DataUtil.N before it is stored. GetPostData returns the stored
      // value, and BuildRequestText measures the Content-Length from it.
      bif = DataUtil.N(data);
    }

    /// 
    /// <summary>
    /// The content type of the data sent to the server.
    /// </summary>
    /// 
    public virtual string GetPostContentType() {
      return bih;
    }

    /// 
    /// <summary>
    /// The content type of the data sent to the server.
    /// </summary>
    /// 
    public virtual void SetPostContentType(string contentType) {
      bih = (contentType != null ? contentType : "");
    }

    /// 
    /// <summary>
    /// The type of the data being returned from the server via an HTTP GET or HEAD (MIME header).
    /// </summary>
    /// 
    public string GetReturnedContentType() {
      return ft;
    }

    /// 
    /// <summary>
    /// A bool indicating whether the full HTTP request should be able to be retrieved from TransferredRequest.
    /// </summary>
    /// 
    public void SetTransferLogging(bool enabled) {
      // Enabling always starts a new, empty buffer, and disabling drops it. Every recording site
      // checks bij for null first.
      if (enabled) {
        bij = new ByteBuffer();
      } else {
        bij = null;
      }
    }

    /// 
    /// <summary>
    /// The full request sent to the server (only available if TransferredRequest is enabled).
    /// </summary>
    /// 
    public string GetTransferredRequest() {
      if (bij == null) {
        return "";
      } else {
        return DataUtil.hx(bij.Y());
      }
    }


    /// 
    /// <summary>
    /// Indicates whether compressed responses are accepted.
    /// </summary>
    /// 
    public bool GetAcceptCompressed() {
      return l;
    }

    /// 
    /// <summary>
    /// Indicates whether compressed responses are accepted.
    /// </summary>
    /// 
    public void SetAcceptCompressed(bool accept) {
      l = accept;
    }

    /// 
    /// <summary>
    /// Indicates whether the request body is sent with chunked transfer encoding.
    /// </summary>
    /// 
    public bool GetChunkedUpload() {
        return V;
    }

    /// 
    /// <summary>
    /// Indicates whether the request body is sent with chunked transfer encoding.
    /// </summary>
    /// 
    public void SetChunkedUpload(bool chunked) {
      V = chunked;
    }

    /// 
    /// <summary>
    /// The authorization string that was sent to the server in an HTTP "Authorization" line.
    /// </summary>
    /// 
    public virtual string GetAuthorization() {
      // h is recomputed first, without logging, so the value returned matches what the next
      // request would send under the current scheme and challenge.
      this.BuildAuthorization(false);
      return h;
    }

    /// <summary>
    /// Returns one 'x' per character, so logs show only the length of a secret; for example,
    /// "secret" becomes "xxxxxx".
    /// </summary>
    private string MaskPassword(string password)
    {
      AdvertisementEncoder masked = new AdvertisementEncoder();
      masked.FJ(password.Length, 'x');
      return masked.N();
    }

    /// <summary>
    /// Does nothing when CalculateAuthorization (bgz) is off. Otherwise it builds bio.P for the
    /// current ProxyAuthScheme: Basic whenever a proxy user or password is set; Digest only after a
    /// proxy challenge; NTLM when K is set without a token, or after a challenge; Negotiate when K
    /// is set or after a challenge, using ProxyKerberosSPN or "HTTP/&lt;host&gt;" as the target.
    /// Other schemes leave bio.P unchanged.
    /// </summary>
    private void BuildProxyAuthorization() {
      if (!bgz) return;
      string schemeName = "";
      switch (this.bio.G())
      {
        case 0:
          this.bio.P = "";
          if (this.bio.Y().Length != 0 ||
              this.bio.q().Length != 0)
          {
            schemeName = bio.H();
            this.LogVerbose("Proxy AuthScheme: " + schemeName, "Info");
            bio.P = "Basic " + DataUtil.q(1, bio.Y() + ":" + bio.q());
          }
          break;
        case 1:
          bio.P = "";
          if ((bio.Y().Length != 0 || bio.q().Length != 0) && this.bhv.Length > 0) {
            schemeName = bio.H();
            this.LogVerbose("Proxy AuthScheme: " + schemeName, "Info");
            bib.N(bio.Y(),bio.q());
            bib.t(this.fS,this.GetUrlPathAndQuery(),this.GetPostData());
            bio.P = bib.N();
          }
          break;
        case 4:
          bio.P = "";
          if ((K && bhx.Length == 0) || bhv.Length != 0) {
            schemeName = bio.H();
            this.LogVerbose("Proxy AuthScheme: " + schemeName, "Info");
            bio.P = bhw + " " + GetAuthToken(bhw, bio.Y(), bio.q(), bhc, bhx);
            LogVerbose(((TcpConnection2)this).GetNtlmLog(), "ProxyRequest");
          }
          break;
        case 5:
          this.bio.P = "";
          if (K || this.bhv.Length != 0)
          {
            schemeName = bio.H();
            this.LogVerbose("Proxy AuthScheme: " + schemeName, "Info");
            string targetName = bio.u();
            if (DataUtil.hZ(targetName)) targetName = "HTTP/" + bhc;
            bio.P = "Negotiate " + GetAuthToken("Negotiate", bio.Y(), bio.q(), targetName, bhx);
            LogVerbose(((TcpConnection2)this).GetNtlmLog(), "ProxyRequest");
          }
          break;
      }

      // A scheme name is set only when a value was built, so the log lines appear only then, and
      // both the authorization and the password are masked.
      if (!DataUtil.hZ(schemeName))
      {
        this.LogVerbose("Proxy Authorization: " + MaskPassword(this.bio.P), "Info");
        string message = "Authenticating to Proxy: Server '" +  bio.j() + "' on port " + bio.k().ToString() + " with AuthScheme " + schemeName + ". User:'" + bio.Y()+ "', Password:'" + MaskPassword(bio.q()) + "'";
        LogVerbose(message, "Info");
      }
    }

    /// <summary>
    /// Does nothing when CalculateAuthorization is off. Otherwise it computes h for the current
    /// AuthScheme: Basic whenever a user name or password is set; Digest after a challenge or with
    /// ReuseDigest; NTLM when PreAuthenticate is on without a token, or after a challenge;
    /// Negotiate when PreAuthenticate is on or after a challenge. Other schemes leave h as set by
    /// SetAuthorization.
    /// </summary>
    private void BuildAuthorization(bool log) {
      if (!bgz) return;

      biy = false;
      int scheme = base.Q;

      // With AllowNTLMFallback (Ou), a Negotiate scheme that received an NTLM challenge is built
      // as NTLM for this attempt only; base.Q itself is not changed.
      if (Ou && scheme == 5 && bhu.ToLower(System.Globalization.CultureInfo.InvariantCulture).IndexOf("ntlm", StringComparison.Ordinal) > -1)
      {
        scheme = 4;
      }
      // A token from an earlier challenge belongs to the previous connection, so it is discarded
      // whenever the component is not connected.
      if (!this.IsConnected()) {
        bhx = "";
      }
      switch (scheme) {
        case 0:
          h = "";
          if (bhh.Length != 0 || d.Length != 0) {
            if (log) LogVerbose("AuthScheme: Basic", "Info");
            h = "Basic " + DataUtil.q(1,bhh + ":" + d);
          }
          break;
        case 1:
          h = "";
          if ((bhh.Length != 0 || d.Length != 0) && (bhu.Length > 0 || this.C)) {
            if (log) LogVerbose("AuthScheme: Digest", "Info");
            bia.N(bhh, d);
            bia.t(this.fS, this.GetUrlPathAndQuery(), this.GetPostData());
            h = bia.N();
          }
          break;
        case 4:
          h = "";
          if ((bhy && bhx.Length == 0) || this.bhu.Length > 0) {
            if (log) LogVerbose("AuthScheme: NTLM", "Info");
            h = bhw + " " + GetAuthToken(bhw, bhh, d, bhc, bhx);
            if (log) LogVerbose(((TcpConnection2)this).GetNtlmLog(), "Info");
          }
          break;
        case 5:
          h = "";
          if (this.bhy || bhu.Length > 0) {
            if (log) LogVerbose("AuthScheme: Negotiate", "Info");
            string targetName = GetKerberosSpn();
            if (targetName == null || targetName.Length == 0) targetName = "HTTP/" + bhc;
            // Internal Kerberos is used when UseInternalKerberos (OV) is on or biz.f() is set. The
            // password is handed to biz only when both biz.f() and biz.u()
            // (KerberosCredentialsCacheFile) are empty. The KDC is KerberosKdc when set, and the
            // URL host otherwise.
            if (OV || !DataUtil.hZ(biz.f()))
            {
              if (DataUtil.hZ(biz.f()) && DataUtil.hZ(biz.u()))
              {
                biz.G(d);
              }
              biz.c(targetName);
              biz.w(bhh);
              if (!DataUtil.hZ(kerberosKdc))
              {
                biz.p(kerberosKdc);
              }
              else
              {
                biz.p(bhc);
              }
              biz.Y(true);
              biz.z();
              h = DataUtil.hf(biz.x());
            }
            else
            {
              h = GetAuthToken("Negotiate", bhh, d, targetName, bhx);
              if (log) LogVerbose(((TcpConnection2)this).GetNtlmLog(), "Info");
            }
            // biy records NtlmAuthenticator.p applied to the raw token, before the "Negotiate "
            // prefix is added. ShouldSendBody reads it.
            biy = NtlmAuthenticator.p(h);
            h = "Negotiate " + h;
          }
          break;
      }
      // ModifyHeaders is applied before masking, so a subclass sees the real value but the log
      // shows only its length.
      if (log) {
        string modified = ModifyHeaders(this.h);
        LogVerbose("Authorization: " + MaskPassword(modified), "Info");
      }
    }

    /// 
    /// <summary>
    /// Indicates whether URLs are encoded.
    /// </summary>
    /// 
    public bool GetEncodeUrl() {
    		return this.Q;
    }

    /// 
    /// <summary>
    /// Indicates whether URLs are encoded.
    /// </summary>
    /// 
    public void SetEncodeUrl(bool encode) {
	    this.Q = encode;
    }

    /// 
    /// <summary>
    /// The user name to use when authenticating to the server.
    /// </summary>
    /// 
    public virtual string GetUserName() {
	    return this.bhh;
    }

    /// 
    /// <summary>
    /// The user name to use when authenticating to the server.
    /// </summary>
    /// 
    public virtual void SetUserName(string user) {
	    this.bhh = DataUtil.k(user);
    }

    /// 
    /// <summary>
    /// The password to use when authenticating to the server.
    /// </summary>
    /// 
    public virtual string GetPassword() {
	    return this.d;
    }

    /// 
    /// <summary>
    /// The password to use when authenticating to the server.
    /// </summary>
    /// 
    public virtual void SetPassword(string password) {
	    this.d = DataUtil.k(password);
    }

    /// 
    /// <summary>
    /// The authorization string to send to the server.
    /// </summary>
    /// 
    public virtual void SetAuthorization(string authorization) {
	    this.h = DataUtil.k(authorization);
	    // Setting an authorization value switches AuthScheme to 2, unless it is already 2 or 6, so
	    // BuildAuthorization will not overwrite the value.
	    if (base.Q != 2 && base.Q != 6) {
		    base.Q = 2;
	    }
    }

    /// 
    /// <summary>
    /// The type of authentication to perform.
    /// </summary>
    /// 
    public int GetAuthScheme() {
	    return base.Q;
    }

    /// 
    /// <summary>
    /// The type of authentication to perform.
    /// </summary>
    /// 
    public void SetAuthScheme(int scheme) {
	    // Changing the scheme clears the authorization, the password and the user name, so set the
	    // scheme before the credentials; setting the same scheme keeps them. O is recomputed in
	    // every case.
	    if (base.Q != scheme) {
		    base.Q = scheme;
		    h = d = bhh = "";
	    }
      O = (base.Q == 4 ||
           base.Q == 5);
    }

    /// 
    /// <summary>
    /// An email address of the person responsible for sending this request.
    /// </summary>
    /// 
    public virtual string GetFromHeader() {
	    return this.bhk;
    }

    /// 
    /// <summary>
    /// An email address of the person responsible for sending this request.
    /// </summary>
    /// 
    public virtual void SetFromHeader(string from) {
	    bhk = (from != null? from : "");
    }

    /// 
    /// <summary>
    /// The name of the agent being used to issue the request.
    /// </summary>
    /// 
    public string GetUserAgent() {
	    return bhp;
    }

    /// 
    /// <summary>
    /// The name of the agent being used to issue the request.
    /// </summary>
    /// 
    public void SetUserAgent(string userAgent) {
	    bhp = (userAgent != null? userAgent : "");
    }

    /// 
    /// <summary>
    /// Only retrieves document if it has been modified since specified date.
    /// </summary>
    /// 
    public string GetIfModifiedSince() {
	    return q;
    }

    /// 
    /// <summary>
    /// Only retrieves document if it has been modified since specified date.
    /// </summary>
    /// 
    public void SetIfModifiedSince(string date) {
	    q = (date != null? date : "");
    }

    /// 
    /// <summary>
    /// Free format headers to be passed, directly as specified, in the request.
    /// </summary>
    /// 
    public virtual string GetOtherHeaders() {
	    return bhn;
    }

    /// 
    /// <summary>
    /// Free format headers to be passed, directly as specified, in the request.
    /// </summary>
    /// 
    public virtual void SetOtherHeaders(string headers) {
	    // The value passes through HttpComponentBase.SetThreadCulture before it is stored.
	    // BuildRequestText appends the stored value unchanged and also checks its first line for a
	    // Host header.
	    bhn = HttpComponentBase.SetThreadCulture(headers);
    }


    /// 
    /// <summary>
    /// The status line (version and description) returned by the server.
    /// </summary>
    /// 
    public string GetStatusLine() {
    		return bho;
    }

    /// 
    /// <summary>
    /// Indicates whether the platform HTTP client should be used.
    /// </summary>
    /// 
    public bool GetUsePlatformClient() {
      return D;
    }

    /// 
    /// <summary>
    /// Indicates whether the platform HTTP client should be used.
    /// </summary>
    /// 
    public void SetUsePlatformClient(bool usePlatform) {
      this.D = usePlatform;
    }

    /// 
    /// <summary>
    /// HTTP version to use for requests and responses.
    /// </summary>
    /// 
    public string GetHttpVersion() {
	    return M;
    }

    /// 
    /// <summary>
    /// Checks that the given HTTP version is supported.
    /// </summary>
    /// 
    public void SetSslKeyLogFile(string version) {
      // Throws 202 for a null or empty version and for anything other than 1.0, 1.1, 2.0 or 3.0.
      if (DataUtil.hZ(version) || (!("1.0".Equals(version)) && !("1.1".Equals(version)) && !("2.0".Equals(version)) && !("3.0".Equals(version)))) {
        throw (new BleException(202, "Invalid HTTP version. Please use a supported HTTP version (1.0, 1.1, 2.0, 3.0)."));
      }
    }

    /// 
    /// <summary>
    /// HTTP version to use for requests and responses.
    /// </summary>
    /// 
    public void SetHttpVersion(string version) {
	    // 2.0 enables the "h2" ALPN extension. 3.0 creates the Http3Connection once, which
	    // IsConnected, WaitRemaining, XU and the HTTP/3 settings then rely on.
	    M = (version != null? version : "");
      SetSslKeyLogFile(version);
      if (M.Equals("2.0")) {
        base.XD("ALPNExtension=h2");
      }
      if (M.Equals("3.0")) { if (this.F == null) this.F = new Http3Connection(this); }
    }

    /// 
    /// <summary>
    /// Indicates whether HTTP redirects should be performed automatically.
    /// </summary>
    /// 
    public int GetFollowRedirects() {
	    return bhg;
    }

    /// 
    /// <summary>
    /// Indicates whether HTTP redirects should be performed automatically.
    /// </summary>
    /// 
    public void SetFollowRedirects(int mode) {
	    this.bhg = mode;
    }

    public Cookie GetCookie(int index)
    {
      // EnsureCookie throws 156 for an index outside the list and replaces a null slot with an
      // empty Cookie, so the cast below never returns null.
      EnsureCookie(index);
      return (Cookie) bik[index];
    }

    internal void EnsureCookie(int index)
    {
      if (index < 0 || index >= bik.Count)
      {
        throw (new BleException(156,"Invalid cookie index."));
      }
      if (bik[index] == null)
      {
        bik.r(new Cookie(), index);
      }
    }

    /// 
    /// <summary>
    /// Overrides the HTTP method sent in the request line.
    /// </summary>
    /// 
    public void SetMethodOverride(string method) {
	    // The value passes through DataUtil.k. When non-empty, every Send method uses it as the
	    // verb, and CheckResponseStatus removes it after a 303 redirect unless it is GET.
	    this.fr = DataUtil.k(method);
    }

    /// 
    /// <summary>
    /// The raw data received from the server during the last HTTP request as a byte array.
    /// </summary>
    /// 
    public byte[] GetTransferredData() {
      return this.bim.Y();
    }

    /// 
    /// <summary>
    /// The headers received from the server during the last HTTP request (received in the HTTP response only).
    /// </summary>
    /// 
    public string GetTransferredHeaders() {
    		return this.bil.j();
    }

    /// 
    /// <summary>
    /// The total number of bytes received from the server.
    /// </summary>
    /// 
    public long GetBytesTransferred() {
	    return this.bgu;
    }

    ///<summary>
    ///LogLevel controls the logging for this component's traffic.
    ///</summary>
    public override int GetLogLevel() {
      return bja;
    }

    ///<summary>
    ///LogLevel controls the logging for this component's traffic.
    ///</summary>
    public override void SetLogLevel(int level) {
      // Levels of 2 and above also turn on Kerberos packet logging in biz, and lower levels turn
      // it off.
      this.bja = level;

      if (bja >= 2)
      {
        this.biz.XD("LogKerberosPackets=true");
      }
      else
      {
        this.biz.XD("LogKerberosPackets=false");
      }
    }

    protected internal void ClearTransferredData() {
      // reduceMemoryAllocation uses bim.H() and otherwise bim.S(). ExecuteRequest calls this
      // before each attempt, so TransferredData holds only the last response.
      if (reduceMemoryAllocation)
        this.bim.H();
      else
        this.bim.S();
    }

    /// <summary>
    /// Walks a fixed nesting of the BER reply. The first nested integer must be 0, otherwise error
    /// 202 is thrown. The third element then holds a nested buffer that is parsed again, and the
    /// data of its third child is returned.
    /// </summary>
    private byte[] ParseSpnegoResponse(byte[] token)
    {
      BerBuffer response = new BerBuffer(token);
      response.ParseAll();
      if (response.GetChild(0).GetChild(0).GetChild(0).ReadInteger() != 0) throw (new BleException(202, "The target dosen't accept the preferred security mechanism."));
      BerBuffer inner = response.GetChild(0).GetChild(2).GetChild(0).ReadNestedBuffer();
      inner.ParseAll();
      return inner.GetChild(2).GetData();
    }

    /// <summary>
    /// Builds a BER structure that wraps kerberosToken under an object identifier and a one-entry
    /// mechanism list. Each Begin call is closed by the matching End in reverse order, so the
    /// nesting must stay balanced when it is edited.
    /// </summary>
    private byte[] BuildSpnegoToken(byte[] kerberosToken)
    {
      BerBuffer token = new BerBuffer();
      token.BeginContext(96);
      token.WriteOid("1.3.6.1.5.5.2");
      token.BeginContext(160);
      token.BeginSequence();
      token.BeginContext(160);
      token.BeginSequence();
      token.WriteOid("1.2.840.113554.1.2.2");
      token.EndSequence();
      token.EndContext();
      token.BeginContext(162);
      token.WriteOctetString(kerberosToken);
      token.EndContext();
      token.EndSequence();
      token.EndContext();
      token.EndContext();
      return token.GetEncodedBytes();
    }


    /// <summary>
    /// Runs a SOAP token exchange against the current URL. It builds a Kerberos token from the
    /// component's Kerberos settings, wraps it with BuildSpnegoToken, POSTs it, and decodes the
    /// reply. It returns five ';'-joined fields: the decrypted key result, the SecurityContextToken
    /// XML, its Identifier, its Expires value and the whole response XML. It overwrites the post
    /// data and content type and runs a full POST, so calling it during another action fails with
    /// 143.
    /// </summary>
    private string RequestKerberosSecurityContext()
    {
      SoapXmlDocument document = new SoapXmlDocument(null, crr);

      document.QN(true);

      bih = " application/soap+xml; charset=utf-8";
      ConnectionContext kerberos = new ConnectionContext(null, new object());
      string targetName = GetKerberosSpn();
      if (DataUtil.hZ(targetName)) targetName = "HTTP/" + bhc;
      kerberos.c(targetName);
      if (!DataUtil.hZ(kerberosKdc))
      {
        kerberos.p(kerberosKdc);
      }
      else
      {
        kerberos.p(bhc);
      }
      kerberos.w(bhh);
      kerberos.G(d);
      if (!DataUtil.hZ(biz.f())) kerberos.l(biz.f());
      if (!DataUtil.hZ(biz.u())) kerberos.A(biz.u());
      if (!DataUtil.hZ(biz.Y())) kerberos.k(biz.Y());
      if (biz.q() != 0) kerberos.u(biz.q());
      if (!DataUtil.hZ(biz.G())) kerberos.z(biz.G());
      if (!DataUtil.hZ(biz.XD("GSSChecksum"))) kerberos.XD("GSSChecksum=" + biz.XD("GSSChecksum"));
      kerberos.XD("KerberosEncryptionTypes=" + biz.XD("KerberosEncryptionTypes"));
      kerberos.x(biz.c());
      kerberos.o(biz.p());
      // The checksum is 24 bytes: the value 16 written to bytes 0 to 3, and the OR of the five
      // named flags (0x2|0x4|0x8|0x10|0x20 = 0x3E) written to bytes 20 to 23. It replaces any
      // GSSChecksum copied from biz above.
      byte[] checksum = new byte[24];
      DataUtil.S(16, checksum, 0, 4);
      int delegFlag = 0x2;
      int mutualFlag = 0x4;
      int replayFlag = 0x8;
      int sequenceFlag = 0x10;
      int confFlag = 0x20;
      DataUtil.S((delegFlag | mutualFlag | replayFlag | sequenceFlag | confFlag), checksum, 20, 4);
      kerberos.XD("GSSChecksum=" + DataUtil.ht(checksum));
      kerberos.z();
      string token = DataUtil.hx(DataUtil.t(BuildSpnegoToken(kerberos.x()), false));
      string messageId = DataUtil.i();
      string contextId = DataUtil.i();
      string request = "<s:Envelope xmlns:s=\"http://www.w3.org/2003/05/soap-envelope\" xmlns:a=\"http://www.w3.org/2005/08/addressing\">" +
                          "  <s:Header>" +
                          "    <a:Action s:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue</a:Action>" +
                          "    <a:MessageID>urn:uuid:" + messageId + "</a:MessageID>" +
                          "    <a:ReplyTo>" +
                          "      <a:Address>http://www.w3.org/2005/08/addressing/anonymous</a:Address>" +
                          "    </a:ReplyTo>" +
                          "    <a:To s:mustUnderstand=\"1\">" + GetFullUrl() + "</a:To>" +
                          "  </s:Header>" +  "  <s:Body>" +
                          "    <t:RequestSecurityToken Context=\"uuid-" + contextId + "-1\" xmlns:t=\"http://schemas.xmlsoap.org/ws/2005/02/trust\">" +
                          "      <t:TokenType>http://schemas.xmlsoap.org/ws/2005/02/sc/sct</t:TokenType>" +
                          "      <t:RequestType>http://schemas.xmlsoap.org/ws/2005/02/trust/Issue</t:RequestType>" +
                          "      <t:KeySize>256</t:KeySize>" +
                          "      <t:BinaryExchange ValueType=\"http://schemas.xmlsoap.org/ws/2005/02/trust/spnego\" EncodingType=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary\">" +
                          token + "</t:BinaryExchange>" +
                          "    </t:RequestSecurityToken>" +
                          "  </s:Body>" +
                          "</s:Envelope>";

      this.SetPostData(ResponseReader.o(request));
      this.ExecuteAction(2);
      string reply = ResponseReader.w(this.GetTransferredData());
      document.Ql(reply);
      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/BinaryExchange");

      byte[] exchange = DataUtil.t(document.SN());
      kerberos.XD("ParseAPRep=" + DataUtil.hx(DataUtil.t(ParseSpnegoResponse(exchange), false)));
      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/RequestedProofToken/EncryptedKey/CipherData/CipherValue");
      string result = kerberos.XD("DecryptIssuedKey=" + document.SN());

      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/RequestedSecurityToken/SecurityContextToken");
      result = result + ";" + ((XmlElement)document.Sk()[0]).e();

      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/RequestedSecurityToken/SecurityContextToken/Identifier");
      result = result + ";" + document.SN();

      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/Lifetime/Expires");
      result = result + ";" + document.SN();

      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse");
      result = result + ";" + ((XmlElement)document.Sk()[0]).e();

      return result;
    }

    /// <summary>
    /// Runs the same exchange with NTLM in two POSTs: the first sends the initial NTLM message, and
    /// the second sends the message computed from the challenge returned in BinaryExchange. The key
    /// comes from ntlm.q, which is told whether the URL uses the secure scheme. The other four
    /// fields are read exactly as in the Kerberos variant. Like it, this replaces the post data and
    /// needs the component to be idle.
    /// </summary>
    private string RequestNtlmSecurityContext()
    {
      NtlmAuthenticator ntlm = new NtlmAuthenticator(false,false,false);

      ntlm.x(GetUseNtlmV2());
      ntlm.r(true);

      SoapXmlDocument document = new SoapXmlDocument(null, crr);

      document.QN(true);

      string negotiateToken = DataUtil.f(ntlm.G("NTLM", bhh, "", d, "", EmptyBytes.h,null));
      string messageId = DataUtil.i();
      string contextId = DataUtil.i();
      string request = "<s:Envelope xmlns:s=\"http://www.w3.org/2003/05/soap-envelope\" xmlns:a=\"http://www.w3.org/2005/08/addressing\">" +
                          "  <s:Header>" +
                          "    <a:Action s:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue</a:Action>" +
                          "    <a:MessageID>urn:uuid:" + messageId + "</a:MessageID>" +
                          "    <a:ReplyTo>" +
                          "      <a:Address>http://www.w3.org/2005/08/addressing/anonymous</a:Address>" +
                          "    </a:ReplyTo>" +
                          "    <a:To s:mustUnderstand=\"1\">" + GetFullUrl() + "</a:To>" +
                          "  </s:Header>" +
                          "  <s:Body>" +
                          "    <t:RequestSecurityToken Context=\"uuid-" + contextId + "-1\" xmlns:t=\"http://schemas.xmlsoap.org/ws/2005/02/trust\">" +
                          "      <t:TokenType>http://schemas.xmlsoap.org/ws/2005/02/sc/sct</t:TokenType>" +
                          "      <t:RequestType>http://schemas.xmlsoap.org/ws/2005/02/trust/Issue</t:RequestType>" +
                          "      <t:KeySize>256</t:KeySize>" +
                          "      <t:BinaryExchange ValueType=\"http://schemas.xmlsoap.org/ws/2005/02/trust/spnego\" EncodingType=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary\">" +
                          negotiateToken + "</t:BinaryExchange>" +
                          "    </t:RequestSecurityToken>" +
                          "  </s:Body>" +
                          "</s:Envelope>";

      this.SetPostData(ResponseReader.o(request));
      this.ExecuteAction(2);
      string reply = ResponseReader.w(this.GetTransferredData());

      document.Ql(reply);
      document.Qx("/Envelope/Body/RequestSecurityTokenResponse/BinaryExchange");

      byte[] challenge = DataUtil.t(document.SN());
      string authenticateToken = DataUtil.f(ntlm.G("NTLM", bhh, "", d, "", challenge, null));
      messageId = DataUtil.i();
      string response = "<s:Envelope xmlns:s=\"http://www.w3.org/2003/05/soap-envelope\" xmlns:a=\"http://www.w3.org/2005/08/addressing\">" +
                          "  <s:Header>" +
                          "    <a:Action s:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/02/trust/RSTR/Issue</a:Action>" +
                          "    <a:MessageID>urn:uuid:" + messageId + "</a:MessageID>" +
                          "    <a:ReplyTo>" +
                          "      <a:Address>http://www.w3.org/2005/08/addressing/anonymous</a:Address>" +
                          "    </a:ReplyTo>" +
                          "    <a:To s:mustUnderstand=\"1\">" + GetFullUrl() + "</a:To>" +
                          "  </s:Header>" +
                          "  <s:Body>" +
                          "    <t:RequestSecurityTokenResponse Context=\"uuid-" + contextId + "-1\" xmlns:t=\"http://schemas.xmlsoap.org/ws/2005/02/trust\"  xmlns:u=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd\">" +
                          "      <t:BinaryExchange ValueType=\"http://schemas.xmlsoap.org/ws/2005/02/trust/spnego\" EncodingType=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary\">" +
                          authenticateToken + "</t:BinaryExchange>" +
                          "    </t:RequestSecurityTokenResponse>" +
                          "  </s:Body>" +
                          "</s:Envelope>";

      this.SetPostData(ResponseReader.o(response));
      this.ExecuteAction(2);
      string finalReply = ResponseReader.w(this.GetTransferredData());

      document.SO();
      document.Ql(finalReply);


      bool[] secure = new bool[] {DataUtil.Jk(bhb, fd)};
      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/RequestedProofToken/EncryptedKey/CipherData/CipherValue");
      byte[] encryptedKey = DataUtil.t(document.SN());
      string result = DataUtil.f(ntlm.q(encryptedKey, 0, secure));

      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/RequestedSecurityToken/SecurityContextToken");
      result = result + ";" +  ((XmlElement)document.Sk()[0]).e();

      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/RequestedSecurityToken/SecurityContextToken/Identifier");
      result = result + ";" + document.SN();

      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse/Lifetime/Expires");
      result = result + ";" + document.SN();

      document.Qx("/Envelope/Body/RequestSecurityTokenResponseCollection/RequestSecurityTokenResponse");
      result = result + ";" + ((XmlElement)document.Sk()[0]).e();

      return result;
    }

    ///<summary>
    ///This event is fired to deliver log information about the class.
    ///</summary>
    public void LogInfo(string message) { LogEvent(message, "Info"); }

    /// 
    /// <summary>
    /// Fires the Log event at level 1.
    /// </summary>
    /// 
    public virtual void LogEvent(string message, string logType) {
	    this.LogAtLevel(1,message, logType);
    }

    /// 
    /// <summary>
    /// Fires the Log event at level 3.
    /// </summary>
    /// 
    public virtual void LogTrace(string message,string logType) {
      this.LogAtLevel(3,message,logType);
    }

    /// 
    /// <summary>
    /// Fires the Log event at level 2.
    /// </summary>
    /// 
    public virtual void LogVerbose(string message,string logType)
    {
        this.LogAtLevel(2,message,logType);
    }

    /// 
    /// <summary>
    /// Fires the Log event if the level is enabled by LogLevel.
    /// </summary>
    /// 
    public virtual void LogAtLevel(int level,string message,string logType) {
      // Messages above LogLevel are dropped. For example, with LogLevel 2, LogEvent and LogVerbose
      // fire while LogTrace does not.
      if (level > bja){
      } else OnErrorDetail(level,message,logType);
    }

    /// 
    /// <summary>
    /// Logs the firewall handshake data received.
    /// </summary>
    /// 
    protected internal override void OnDataReceived(byte[] data) {
      // Firewall handshake bytes are logged at LogLevel 1 or above, after the base has processed
      // them. Exceptions from logging are swallowed, so they never break the handshake.
      base.OnDataReceived(data);
      try {
        if (bja >= 1){
          LogEvent(FormatBytes(data),"FirewallResponse");
        }
      } catch(System.Exception) {
      }
    }

    /// 
    /// <summary>
    /// Logs the firewall handshake data sent.
    /// </summary>
    /// 
    protected internal override void SendRaw(byte[] data) {
      // The data is sent before it is logged, and a logging failure is ignored, so it cannot
      // affect what goes on the wire.
      base.SendRaw(data);
      try {
        if (bja >= 1) {
          LogEvent(FormatBytes(data),"FirewallRequest");
        }
      } catch(System.Exception) {
      }
    }

    /// <summary>
    /// Control bytes other than CR and LF are shown as "0x" followed by DataUtil.i(value, 1). All
    /// other bytes are cast straight to char, so bytes of 128 and above appear as the characters
    /// U+0080 to U+00FF.
    /// </summary>
    private string FormatBytes(byte[] data) {
      System.Text.StringBuilder text = new System.Text.StringBuilder();
      for (int index = 0; index < data.Length; index++) {
        byte value = data[index];
        if (value < 32 && value != '\r' && value != '\n') {
          text.Append("0x" + DataUtil.i(value, 1));
        } else {
          text.Append((char)value);
        }
      }
      return text.ToString();
    }

    /// <summary>
    /// Gets or sets a configuration setting.
    /// </summary>
    protected internal override string XD(ConfigLine setting)
    {
      // setting.Y() true means a read that returns the current value. Otherwise the value is
      // applied and an empty string is returned at the end. Several names (TransferredData,
      // TransferredHeaders, StatusLine, SentHeaders, BytesTransferred and so on) act only on read,
      // so a write falls through to later branches and finally to base.XD.
      // IgnoreInvalidChunkHeaders is accepted and has no effect.
      if (setting.u("UsePlatformHTTPClient")) {
        if (setting.Y()) return "" + GetUsePlatformClient();
        SetUsePlatformClient(setting.d());
      } else if (setting.u("HttpVersion")) {
        if (setting.Y()) return GetHttpVersion();
        // Writing goes through SetHttpVersion, so an unsupported value throws 202, and 3.0 creates
        // the HTTP/3 connection.
        SetHttpVersion(setting.j());
      } else if (setting.u("UseChunkedEncoding")) {
        if (setting.Y()) return "" + GetChunkedUpload();
        SetChunkedUpload(setting.d());
      } else if (setting.u("IgnoreInvalidChunkHeaders")) {
      } else if (setting.u("AllowHTTPCompression")) {
        if (setting.Y()) return "" + GetAcceptCompressed();
        SetAcceptCompressed(setting.d());
      } else if (setting.u("UserAgent")) {
        if (setting.Y()) return GetUserAgent();
        SetUserAgent(setting.j());
      } else if (setting.u("Authorization")) {
        if (setting.Y()) return GetAuthorization();
        SetAuthorization(setting.j());
      } else if (setting.u("AuthorizationString")) {
        if (setting.Y()) return GetThreadUICulture();
        SetAuthorizationString(setting.j());
      } else if (setting.u("TransferredDataLimit") || setting.u("MaxTransferredData")) {
        // Both names address the same limit H, which caps what the memory-output paths store.
        if (setting.Y()) return "" + H;
        H = setting.G();
      } else if (setting.u("TransferredData") && setting.Y()) {
        return DataUtil.hx(GetTransferredData());
      } else if (setting.u("ResetTransferredData") && setting.Y()) {
        ClearTransferredData();
      } else if (setting.u("TransferredHeaders") && setting.Y()) {
        return GetTransferredHeaders();
      } else if (setting.u("StatusLine") && setting.Y()) {
        return GetStatusLine();
      } else if (setting.u("StatusCode") && setting.Y()) {
        string statusLine = GetStatusLine();
        if (!DataUtil.hZ(statusLine)) return ParseStatusCode(statusLine);
      } else if (setting.u("TransferredRequest")) {
        if (setting.Y()) return "" + GetTransferredRequest();
        SetTransferLogging(DataUtil.Jk(setting.V(), "On"));
      } else if (setting.u("SentHeaders") && setting.Y()) {
        // SentHeaders reports the last head sent, with the SecureHeaderFields values masked.
        return bii == null ? "" : MaskSecureHeaders(DataUtil.hx(bii), fh);
      } else if (setting.u("SecureHeaderFields")) {
        if (setting.Y()) return fh;
        fh = setting.V();
      } else if (setting.u("ReturnedContentType") && setting.Y()) {
        return GetReturnedContentType();
      } else if (setting.u("KeepAlive")) {
        if (setting.Y()) return "" + GetTcpKeepAlive();
        SetTcpKeepAlive(setting.d());
      } else if (setting.u("ProxyAuthScheme")) {
        if (setting.Y()) return "" + bio.G();
        bio.w(setting.x());
      } else if (setting.u("ProxyAuthorization")) {
        if (setting.Y()) return bio.e();
        bio.Y(setting.j());
      } else if (setting.u("ProxyPassword")) {
        if (setting.Y()) return bio.q();
        bio.A(setting.j());
      } else if (setting.u("ProxyUser")) {
        if (setting.Y()) return bio.Y();
        bio.j(setting.j());
      } else if (setting.u("ProxyServer")) {
        if (setting.Y()) return bio.j();
        bio.l(setting.j());
      } else if (setting.u("ProxyPort")) {
        if (setting.Y()) return "" + bio.k();
        bio.e(setting.x());
      } else if (setting.u("ProxySSL")) {
        if (setting.Y()) return "" + bio.l();
        bio.p(setting.x());
      } else if (setting.u("ProxyKerberosSPN")) {
        if (setting.Y()) return bio.u();
        bio.t(setting.j());
      } else if (setting.u("IfModifiedSince")) {
        if (setting.Y()) return GetIfModifiedSince();
        SetIfModifiedSince(setting.V());
      } else if (setting.u("LocalFile")) {
        if (setting.Y()) return CaptureMasterThread();
        r(setting.V());
      } else if (setting.u("MaxHTTPCookies")) {
        if (setting.Y()) return "" + biq;
        biq = setting.x();
      } else if (setting.u("MaxHeaders")) {
        if (setting.Y()) return "" + bir;
        bir = setting.x();
      } else if (setting.u("AcceptEncoding")) {
        if (setting.Y()) return bhj + "";
        bhj = setting.j();
      } else if (setting.u("EncodeURL")) {
        if (setting.Y()) return "" + GetEncodeUrl();
        SetEncodeUrl(setting.d());
      } else if (setting.u("EncodeQueryString")) {
        if (setting.Y()) return "" + I;
        I = setting.d();
      } else if (setting.u("EncodeRedirectLocation")) {
        if (setting.Y()) return "" + B;
        B = setting.d();
      } else if (setting.u("GetOn302Redirect")) {
        if (setting.Y()) return "" + bhf;
        bhf = setting.d();
      } else if (setting.u("AbsoluteURI")) {
        if (setting.Y()) return "" + biu;
        biu = setting.d();
      } else if (setting.u("AuthenticateAfterHeader")) {
        // AuthenticateAfterHeader is the inverse of PreAuthenticate; both read and write bhy.
        if (setting.Y()) return "" + !bhy;
        bhy = !setting.d();
      } else if (setting.u("PreAuthenticate")) {
        if (setting.Y()) return "" + bhy;
        bhy = setting.d();
      } else if (setting.u("Append")) {
        if (setting.Y()) return "" + e;
        e = setting.d();
      } else if (setting.u("PostDataAfterNegotiate")) {
        if (setting.Y()) return "" + bhz;
        bhz = setting.d();
      } else if (setting.u("DontClearCookiesOnUrlChange")) {
        if (setting.Y()) return "" + X;
        X = setting.d();
      } else if (setting.u("FollowRedirects")) {
        if (setting.Y()) return "" + GetFollowRedirects();
        SetFollowRedirects(setting.x());
      } else if (setting.u("MaxRedirectAttempts")) {
        if (setting.Y()) return "" + biv;
        biv = setting.x();
      } else if (setting.u("HttpCookies")) {
        if (setting.Y()) return fg + "";
        this.fg = setting.j();
      } else if (setting.u("BytesTransferred") && setting.Y()) {
        return "" + bgu;
      } else if (setting.u("ChunkSize")) {
        if (setting.Y()) return "" + biw;
        biw = setting.x();
        bic.j(biw);
      } else if (setting.u("AllowIdenticalRedirectURL")) {
        if (setting.Y()) return "" + bix;
        bix = setting.d();
      } else if (setting.u("ProxyAuthenticateAfterHeader")) {
        if (setting.Y()) return "" + !K;
        K = !setting.d();
      } else if (setting.u("SpnegoSecurityData")) {
        // Reading SpnegoSecurityData runs a complete network exchange. A write with the value
        // "kerberos" uses the Kerberos variant, and every read or other value uses NTLM.
        if (!setting.Y() && DataUtil.Jk(setting.j(), "kerberos"))
          return this.RequestKerberosSecurityContext();
        return this.RequestNtlmSecurityContext();
      } else if (setting.u("OtherHeaders")) {
        if (setting.Y()) return this.GetOtherHeaders() + "";
        this.SetOtherHeaders(setting.j());
      } else if (setting.u("KerberosToken") && !setting.Y()) {
        // Writing a KerberosToken first sets AuthScheme 2, which clears user, password and
        // authorization when the scheme changes, then sends "Negotiate <token>" as the
        // authorization.
        SetAuthScheme(2);
        SetAuthorization("Negotiate " + setting.V());
      } else if (setting.u("NegotiatedHTTPVersion") && setting.Y()) {
        return bhq;
      } else if (setting.u("LogLevel")) {
        if (setting.Y()) return GetLogLevel() + "";
        SetLogLevel(setting.x());
      } else if (setting.u("AllowNTLMFallback")) {
        if (setting.Y()) return "" + Ou;
        Ou = setting.d();
      } else if (setting.u("AllowHTTPFallback")) {
        if (setting.Y()) return "" + OO;
        this.OO = setting.d();
      } else if (setting.u("HTTP2HeadersWithoutIndexing")) {
        if (setting.Y()) return bic.N();
        bic.Y(setting.j());
      } else if (setting.u("UseInternalKerberos")) {
        if (setting.Y()) return OV + "";
        OV = setting.d();
      } else if (setting.u("KerberosKeytabFile")) {
        return biz.XD(setting);
      } else if (setting.u("KerberosEncryptionTypes")) {
        return biz.XD(setting);
      } else if (setting.u("KerberosUseTCP")) {
        if (setting.Y())
          return biz.c() + "";
        biz.x(setting.d());
      } else if (setting.u("KerberosCredentialsCacheFile")) {
        if (setting.Y())
          return biz.u();
        biz.A(setting.j());
      } else if (setting.u("")) {
        if (setting.Y())
          return biz.Y();
        biz.k(setting.j());
      } else if (setting.u("")) {
        if (setting.Y())
          return biz.q() + "";
        biz.u(setting.x());
      } else if (setting.u("KerberosTGSRealm") || setting.u("KerberosServiceRealm")) {
        if (setting.Y())
          return biz.G();
        biz.z(setting.j());
      } else if (setting.u("KerberosKDCPort")) {
        if (setting.Y())
          return biz.p() + "";
        biz.o(setting.x());
      } else if (setting.u("KerberosAutoRefreshToken")) {
        if (setting.Y())
          return biz.d() + "";
        biz.GT(setting.d());
      } else if (setting.u("KerberosMaxAuthRetryCount")) {
        if (setting.Y())
          return biz.b() + "";
        biz.GG(setting.x());
      } else if (setting.u("KerberosGSSChecksum")) {
        if (setting.Y())
          return biz.XD("GSSChecksum");
        biz.XD("GSSChecksum=" + setting.j());
      } else if (setting.u("KerberosIncludePAC")) {
        if (setting.Y())
          return biz.XD("IncludePAC");
        // Setting KerberosIncludePAC also turns on internal Kerberos and calls biz.x(true), the
        // method that KerberosUseTCP writes through.
        OV = true;
        biz.x(true);
        biz.XD("IncludePAC=" + setting.d().ToString());
      } else if (setting.u("KerberosIntermediateTGSCount")) {
        if (setting.Y())
          return biz.XD("IntermediateTGSCount");
        biz.XD("IntermediateTGSCount=" + setting.x().ToString());
      } else if (setting.u("KerberosIntermediateTGSKDCHosts")) {
        if (setting.Y())
          return biz.XD("IntermediateTGSKDCHosts");
        biz.XD("IntermediateTGSKDCHosts=" + setting.j());
      } else if (setting.u("KerberosIntermediateTGSKDCPorts")) {
        if (setting.Y())
          return biz.XD("IntermediateTGSKDCPorts");
        biz.XD("IntermediateTGSKDCPorts=" + setting.x().ToString());
      } else if (setting.u("KerberosIntermediateTGSRealms")) {
        if (setting.Y())
          return biz.XD("IntermediateTGSRealms");
        biz.XD("IntermediateTGSRealms=" + setting.j());
      } else if (setting.u("RetryErrorCodes")) {
        if (setting.Y()) return fx;
        this.fx = setting.V();
      } else if (setting.u("UseIDNs")) {
        if (setting.Y()) return "" + A;
        A = setting.d();
      } else if (setting.u("PreserveConnection")) {
        if (setting.Y()) return "" + bgw;
        bgw = setting.d();
      } else if (setting.u("FireTransferForProxyAuthErrors")) {
        if (setting.Y()) return "" + bgy;
        bgy = setting.d();
      } else if (setting.u("AlwaysFireStartTransfer")) {
        if (setting.Y()) return "" + bgx;
        bgx = setting.d();
      } else if (setting.u("UsePlatformDeflate")) {
        if (setting.Y()) return "" + bit.G();
        bit.H(setting.d());
      } else if (setting.u("CompressHTTPRequest")) {
        if (setting.Y()) return "" + bit.l();
        bit.e(setting.d());
      } else if (setting.u("CalculateAuthorization")) {
        if (setting.Y()) return "" + bgz;
        bgz = setting.d();
      } else if (setting.u("InBufferSize")) {
        // A new InBufferSize is also applied to the TransferredData buffer before the base stores
        // it.
        if (!setting.Y()) bim.k(setting.x());
        return base.XD(setting);
      } else if (setting.u("HTTP2LocalWindowSize")) {
        if (setting.Y()) return "" + bic.j();
        bic.q(setting.x());
      } else if (setting.u("ReuseDigest")) {
        if (setting.Y()) return "" + C;
        C = setting.d();
      } else if (setting.u("HTTP2KeepaliveInterval")) {
        if (setting.Y()) return bic.u() + "";
        bic.N(setting.x());
      } else if (setting.u("FallBackToHttpProxy")) {
        if (setting.Y()) return "" + s;
        s = setting.d();
      } else if (setting.u("Http3EnableQUICLogs")) {
        // HTTP/3 logging needs the Http3Connection, which exists only after HttpVersion is set to
        // 3.0; without it the setting fails with 702.
        if (F == null) throw (new BleException(702, "Please set HTTPVersion to 3 before using the feature."));
        if (setting.Y()) return F.H() + "";
        F.N(setting.d());
      } else if (setting.u("UseProxyAutoConfigURL")) {
        if (setting.Y()) return "" + OA;
        OA = setting.d();
      } else {
        // With HttpVersion 3.0 the negotiated TLS details come from the Http3Connection, because
        // that connection is not the base socket.
        if (M.Equals("3.0") && (setting.u("SSLNegotiatedVersion") || setting.u("SSLNegotiatedCipher") || setting.u("SSLNegotiatedCipherEncAlg") || setting.u("SSLNegotiatedCipherSuite") || setting.u("SSLNegotiatedKeySize") || setting.u("SSLNegotiatedKeyExchange")  || setting.u("SSLNegotiatedKeyExchangeSize")))
        {
            return F.r(setting);
        }
        return base.XD(setting);
      }
      return "";
    }

    /// <summary>
    /// Fires the connection result event.
    /// </summary>
    /// 
    public override void FireConnectResult(int code,string description) {
      if (bip!=null)
      {
        this.bip.J(code,description);
      }
    }

    /// 
    /// <summary>
    /// Fires the status event.
    /// </summary>
    /// 
    public override void FireStatus(string text,int code,string description,string detail) {
      if (bip != null)
      {
        this.bip.O(text, code, description);
      }
    }

    /// 
    /// <summary>
    /// Fires the disconnected event.
    /// </summary>
    /// 
    public override void FireDisconnect(int code,string description) {
      if (this.bip != null)
      {
        this.bip.Q(code,description);
      }
    }

    /// 
    /// <summary>
    /// Fires the StartTransfer event when communication with the server is about to begin.
    /// </summary>
    /// 
    public override void RaiseStartTransfer(int direction) {
      if(this.bip!=null){
        this.bip.u(direction);
      }
    }

    /// 
    /// <summary>
    /// Fires the Transfer event when document information is being sent or received.
    /// </summary>
    /// 
    public override void RaiseTransferEvent(int direction,long bytesTransferred,byte[] text) {
      // PercentDone comes from bli[direction].S(bytesTransferred), measured against the total
      // stored in bli[direction].t before the transfer started.
      RaiseDataEvent(direction,bytesTransferred,bli[direction].S(bytesTransferred),text);
    }

    public virtual void RaiseDataEvent(int direction,long bytesTransferred,int percentDone,byte[] text) {
      if(this.bip!=null){
        this.bip.J(direction,bytesTransferred,percentDone,text);
      }
    }

    public override void OnIncomingBinary(int count,byte[] data) {
      // Raw incoming bytes are added to the TransferredRequest buffer when it is enabled, and
      // count toward bgv before the base processes them.
      if (this.bij != null) {
        bij.k(data, 0, data.Length);
      }
      this.bgv += count;
      base.OnIncomingBinary(count, data);
    }

    ///<summary>
    ///Fires the EndTransfer event when a document transfer has been completed.
    ///</summary>
    public override void RaiseEndTransfer(int direction) {
      if (this.bip != null) {
        this.bip.c(direction);
      }
    }

    ///<summary>
    ///Fires the Error event when an error occurs.
    ///</summary>
    public override void FireError(int code,string description) {
      if (this.bip != null) {
        this.bip.t(code, description);
      }
    }
    
    /// 
    /// <summary>
    /// Stores a response header and fires the header event.
    /// </summary>
    /// 
    public void StoreResponseHeader(string name, string value) {
      // An empty name is applied to the header returned by ListExtensions.q(bis) instead of being
      // added as a new one. New headers are dropped once bis holds MaxHeaders entries, but the
      // Header event still fires for them; for example, with MaxHeaders 2 a third header is
      // announced but not stored.
      if (name.Length == 0 && (bir == -1 || !(bis.Count > bir))) {
        ((HttpHeader)ListExtensions.q(bis)).k(value);
      } else if (bir == -1 || bis.Count < bir) {
        this.bis.Add(new HttpHeader(name, value));
      }
      RaiseHeaderNotice(name, value);
    }


    public virtual void RaiseHeaderNotice(string name,string value) {
      // Header and cookie events are suppressed while cro holds an error, so listeners do not see
      // headers from a failed response.
      if (this.bip != null && this.cro == null) {
        this.bip.k(name, value);
      }
    }

    public virtual void RaiseStatusLine(string httpVersion,int code,string description) {
      if(this.bip!=null){
        this.bip.H(httpVersion,code,description);
      }
    }

    public override void OnErrorDetail(int level,string message,string logType) {
      if(this.bip != null){
        this.bip.N(level,message,logType);
      }
    }

    /// 
    /// <summary>
    /// Adds or replaces a cookie and fires the cookie event.
    /// </summary>
    /// 
    public void AddCookie(Cookie cookie) {
      // A matching cookie is replaced in place. A new cookie is appended only while the list is
      // below MaxHTTPCookies (-1 means no limit). The Cookie event fires even when the cookie was
      // dropped.
      int index = FindCookieIndex(cookie);
      if (index != -1) {
        this.bik.r(cookie, index);
      } else if (biq == -1 || bik.Count < biq) {
        this.bik.Add(cookie);
      }
      this.RaiseCookieEvent(cookie.Y(),cookie.M(),cookie.V(),cookie.c(),cookie.S(),cookie.k());
    }

    public virtual void RaiseCookieEvent(string name, string value, string expiration, string path, string domain, bool secure) {
      if (this.bip != null && this.cro == null) {
        this.bip.N(name, value, expiration, path, domain, secure);
      }
    }

    public virtual void RaiseRedirectCheck(string location,bool[] accept) {
      if (this.bip != null) {
        this.bip.C(location,accept);
      }
    }
  }

}

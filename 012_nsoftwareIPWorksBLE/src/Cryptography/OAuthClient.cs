/*
 * Runs an OAuth 2.0 client over the inherited HTTP request machinery. GetAuthorizationToken is the
 * entry point: it either refreshes with the stored refresh token or dispatches on btz and bup to a
 * grant-specific routine, and every token request ends in PostForm, which parses the JSON reply
 * into bua and the token fields. Browser-based grants build the authorization URL, launch a
 * browser and wait while an embedded server n receives the redirect in HandleWebRequest. That
 * callback fills btu or the token and then stops the server. bua is shared by URL building (params
 * flagged as set by us) and by server and redirect replies (unflagged); bve and bvf are parallel
 * name and value lists of extra form variables.
 */
namespace nsoftware.IPWorksBLE.Cryptography {
  using System;
	using System.Globalization;
	using System.Text;
	using System.Diagnostics;
	using System.ComponentModel;
	using System.IO;

	internal sealed partial class OAuthClient : HttpRequestComponent {
		/// <summary>
		/// Returns btt, the access token set by SetAccessToken, PostForm or the implicit redirect;
		/// GetSslProvider appends it to the token-info URL.
		/// </summary>
		public string CloseRecordFile() {
			return this.btt;
		}

		public void SetAccessToken(string newValue) {
			btt = newValue;
		}

		/// <summary>
		/// btu holds the authorization code, or the device code stored by RequestDeviceCode, and is
		/// posted as code= by the token requests.
		/// </summary>
		public void SetAuthorizationCode(string newValue) {
			btu = newValue;
		}

		/// <summary>
		/// Returns fh, the PKCE verifier; CreateCodeChallenge overwrites it each time
		/// GetAuthorizationUrl adds a challenge.
		/// </summary>
		public string GetUseCustomEventQueue() {
			return this.fh;
		}

		public void SetPkceVerifier(string newValue) {
			this.fh = newValue;
		}

		public int GetPendingBytes() {
			return bup;
		}

		/// <summary>
		/// bup picks the grant routine in GetAuthorizationToken: 1 implicit, 2 password, 3 client
		/// credentials, 4 admin consent, 0 web server. Any value outside 0..4 is stored as 0, so 7
		/// or -1 both become 0.
		/// </summary>
		public void SetGrantType(int newValue) {
			bup = newValue;
			if (bup < 0 || bup > 4) bup = 0;
		}

		/// <summary>
		/// h holds the refresh token; while it is non-empty, GetAuthorizationToken skips grant
		/// dispatch and calls RequestToken(true).
		/// </summary>
		public void SetAuthorizationString(string newValue) {
			this.h = newValue;
		}

		public void SetTls13KeyShareGroups(string newValue) {
			// Lowercases before comparing, so "BEARER" maps to 0 and "Mac" to 1; any other text
			// leaves buj unchanged, and a null value throws on ToLower.
			newValue = newValue.ToLower(CultureInfo.InvariantCulture);
			if (newValue.Equals("bearer")) {
				buj = 0;
			} else if (newValue.Equals("mac")) {
				buj = 1;
			}
		}

		public string GetTimeout() {
			// Inverse of SetTls13KeyShareGroups; GetAuthorizationToken rejects every buj except 0
			// with error 806.
			switch (buj) {
				case 0:
					return "Bearer";
				case 1:
					return "MAC";
				default:
					return "Unknown";
			}
		}

		public int DetachEvents() {
			// T is the remaining token lifetime in seconds from expires_in; PollDeviceToken counts
			// it down.
			return this.T;
		}

		void SetExpiresIn(string value) {
			// A missing or empty expires_in leaves T at its previous value.
			if (!IsEmpty(value)) {
				this.T = this.t(value);
			}
		}

		public string GetJwtCertStoreData() {
			return this.ft;
		}

		/// <summary>
		/// Accepts either a readable file path or the JSON text itself and copies the recognised
		/// key fields into the JWT and endpoint settings. ft keeps the raw input for
		/// GetJwtCertStoreData. Parsing stops at the first failure, and fields already assigned
		/// keep their new values.
		/// </summary>
		public void SetJwtCertStoreData(string newValue) {
			ft = newValue;
			string decFileStr = newValue;
			FileReadStream cryptoPL = null;
			try {
				AddressParser inputfile = new AddressParser(decFileStr);
				// When the value resolves to a readable file, its bytes replace the value as text;
				// otherwise the value is parsed as JSON directly.
				if (inputfile.S()) {
					cryptoPL = new FileReadStream(inputfile);
					byte[] keybytes = new byte[cryptoPL.Qy()];
					cryptoPL.L(keybytes, 0, keybytes.Length);
					decFileStr = DataUtil.hU(keybytes);
				}
				JsonReader xq = new JsonReader(null, new object());
				xq.t(true);
				xq.w(true);
				xq.e(decFileStr);
				string jkey = ReadJsonPath(xq, "/json/private_key");
				// A private key switches the JWT certificate source to store type 7 with the key
				// text as the store, an empty password and subject "*".
				if (jkey.Length > 0) {
					bux = jkey;
					buw = 7;
					buy = "";
					buz = "*";
				}
				string jemail = ReadJsonPath(xq, "/json/client_email");
				if (jemail.Length > 0) {
					bvb = jemail;
				}
				string jclientid = ReadJsonPath(xq, "/json/client_id");
				if (jclientid.Length > 0) {
					this.g = jclientid;
				}
				string jturi = ReadJsonPath(xq, "/json/token_uri");
				// token_uri serves both as the token endpoint and as the JWT audience claim.
				if (jturi.Length > 0) {
					bud = jturi;
					bvc = jturi;
				}
				string jauri = ReadJsonPath(xq, "/json/auth_uri");
				if (jauri.Length > 0) {
					buc = jauri;
				}
			} catch (Exception e) {
			} finally {
				// The stream is closed whether or not parsing succeeded; a failure while closing
				// is ignored.
				if (cryptoPL != null) {
					try {
						cryptoPL.QR();
					} catch (Exception t) {
					}
					cryptoPL = null;
				}
			}
		}

		public bool GetThreadCulture() {
			// Picks "https" over "http" when the redirect URI for the embedded server is
			// generated.
			return n.IsProxyEnabled();
		}

		public int CaptureMasterThread() {
			// Port of the embedded server, used in the generated redirect URI and in
			// StartWebServer.
			return n.GetLocalPort();
		}

		public string ResetState2() {
			return this.I;
		}

		public void SetResponseType(string newValue) {
			I = newValue;
		}

		public bool GetRecordToFile() {
			// bvj starts true; while true, GetAuthorizationToken fails with 801 when no access
			// token was obtained.
			return this.bvj;
		}

		public string MarkWriteStart() {
			return this.buk;
		}

		public void SetWebServerResponse(string newValue) {
			// buk caches the success page HTML; when empty, HandleWebRequest rebuilds it from the
			// heading and message settings.
			buk = newValue;
		}

		public string GetReuseSslSession() {
			return this.bul;
		}

		public void PutUrl(string newValue) {
			// bul caches the failure page HTML and is rebuilt the same way when empty.
			bul = newValue;
		}

		public string GetAllowWeakDhKeys() {
			// Renders the product image setting fb through SetTls13SupportedGroups.
			return SetTls13SupportedGroups(fb);
		}

		public string GetSingleLineMode() {
			// Renders the company image setting fP through SetTls13SupportedGroups.
			return SetTls13SupportedGroups(fP);
		}

		/// <summary>
		/// Turns an image reference into HTML. An http or https URL becomes an img tag that links
		/// to it, a readable file is inlined, and anything else yields null. A null value throws on
		/// StartsWith.
		/// </summary>
		public string SetTls13SupportedGroups(string value) {
			if (value.StartsWith( "http://", StringComparison.Ordinal ) || value.StartsWith( "https://", StringComparison.Ordinal )) {
				return "<img src=\"" + value + "\" />";
			}
			AddressParser inputfile = new AddressParser(value);
			if (inputfile.S()) {
				ByteBuffer outputfile = new ByteBuffer();
				// The file is read in 64 KiB chunks into outputfile until a read returns 0.
				byte[] buffer = new byte[65536];
				int r = 0;
				FileReadStream cryptoPL = null;
				try {
					cryptoPL = new FileReadStream(inputfile);
					while ((r = cryptoPL.QW(buffer)) > 0) {
						outputfile.l(buffer, 0, r);
					}
					cryptoPL.QR();
				} catch (Exception e) {
					// Any read failure is reported as error 305 with the parsed file name.
					throw new BleException(305, "Could not read file (" + inputfile.r() + ").");
				} finally {
					if (cryptoPL != null) {
						try {
							cryptoPL.QR();
						} catch (Exception f) {
						}
					}
				}
				// The suffix check is case-sensitive: "logo.svg" is returned as raw markup, while
				// "LOGO.SVG" or "logo.png" becomes a base64 data URI labelled image/png.
				if (value.EndsWith(".svg", StringComparison.Ordinal)) {
					return DataUtil.hU(outputfile.Y());
				}
				string encimg = DataUtil.f(outputfile.Y());
				return "<img src=\"data:image/png;base64," + encimg + "\" />";
			} else return null;
		}

		/// <summary>
		/// Restores the configuration fields to their defaults and clears the param, token-info and
		/// form-variable lists. Notable defaults are a 3600-second JWT lifetime, RS256, certificate
		/// subject "*", btx true so the next flow regenerates the authorization URL, and J, bvj and
		/// bvm all true.
		/// </summary>
		private void ResetDefaults() {
			this.btt = "";
			this.btu = "";
			this.btv = "";
			this.btw = "";
			this.btx = true;
			this.bua.Clear();
			this.h = "";
			this.bub = "";
			this.buo = false;
			this.O = 0;
			this.bun = 0L;
			this.bus.Clear();
			this.but.Clear();
			this.bur = "https://www.googleapis.com/oauth2/v1/tokeninfo";
			this.fl = "http://oauth.net/grant_type/device/1.0";
			this.m = true;
			this.bux = "";
			this.buw = 0;
			this.buy = "";
			this.buz = "*";
			this.bva = "";
			this.bvb = "";
			this.bvc = "";
			this.v = 3600;
			this.Z = "RS256";
			this.buv = "";
			this.buu = "";
			this.bvd = 0;
			this.bve.G();
			this.bvf.G();
			this.ff = "";
			this.fr = "";
			this.fS = "";
			this.bup = 0;
			this.buq = "";
			this.I = "";
			this.bvi = false;
			this.bvj = true;
			this.bvm = true;
			this.J = true;
			this.B = 0;
			this.fh = "";
			this.fx = "";
			this.bvk.Clear();
			this.bvl.Clear();
		}

		/// <summary>
		/// True only when bup equals type and btz is 0 or 3, the two modes in which
		/// GetAuthorizationToken dispatches on bup.
		/// </summary>
		private bool IsGrantType(int type) {
			return (type == this.bup && (this.btz == 0 || this.btz == 3));
		}

		private static bool IsEmpty(string s) {
			// Treats null and "" alike.
			return (s == null || !(s.Length > 0));
		}

		private static bool EqualsIgnoreCase(string s0, string s1) {
			// Returns false if either side is empty, so two empty strings do not match; "Code" and
			// "code" do.
			if (IsEmpty(s0) || IsEmpty(s1)) return false;
			return s0.ToLower(System.Globalization.CultureInfo.InvariantCulture).Equals(s1.ToLower(System.Globalization.CultureInfo.InvariantCulture));
		}

		private string GetParam(string key) {
			// Looks only at params received from a server or redirect, not those set for the URL;
			// a missing name and an empty value both yield "".
			int i = this.FindParam(key, false);
			if (i < 0) return "";
			ResponseParam p = (ResponseParam)this.bua[i];
			return p.G();
		}

		private int FindParam(string key, bool isSet) {
			// Lowercases the lookup key, then returns the index of the first entry whose set-by-us
			// flag equals isSet and whose stored name equals the key, or -1.
			key = key.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			for (int i = 0; i < this.bua.Count; i++) {
				ResponseParam p = (ResponseParam)this.bua[i];
				if (p.e() == isSet && p.H().Equals(key)) {
					return i;
				}
			}
			return -1;
		}

		private void AddParam(string key, string value) {
			// The first value for a name wins and empty values are skipped. Because PostForm and
			// HandleWebRequest clear bua, URL params are added again after either runs.
			if (this.FindParam(key, true) < 0 && !IsEmpty(value)) {
				this.bua.Add(new ResponseParam(key, value));
			}
		}

		/// <summary>
		/// On Unix, the presence of both /Applications and /System is taken as macOS; every other
		/// Unix counts as Linux.
		/// </summary>
		private static string GetBrowserCommand() {
			string platform = "win";
			if (Environment.OSVersion.Platform == PlatformID.Unix) {
				if (System.IO.Directory.Exists("/Applications") && System.IO.Directory.Exists("/System"))
					platform = "mac";
				else
					platform = "linux";
			}
			if (platform.IndexOf("win", StringComparison.Ordinal) >= 0) {
				return "cmd.exe /C start";
			} else if (platform.IndexOf("mac", StringComparison.Ordinal) >= 0) {
				return "open";
			} else {
				return "xdg-open";
			}
		}

		/// <summary>
		/// Starts the browser with the URL. On Windows the URL passes through cmd.exe, so ^ &amp; |
		/// &lt; &gt; are caret-escaped; without this, an &amp; in the query would end the start
		/// command.
		/// </summary>
		private static void LaunchBrowser(string startInfo, string arguments, bool useShellExecuteFalse, bool createNoWindow) {
			string platform = "win";
			if (Environment.OSVersion.Platform == PlatformID.Unix) {
				if (System.IO.Directory.Exists("/Applications") && System.IO.Directory.Exists("/System"))
					platform = "mac";
				else
					platform = "linux";
			}
			try {
				if (platform.IndexOf("win", StringComparison.Ordinal) >= 0) {
					arguments = arguments.Replace("^", "^^").Replace("&", "^&").Replace("|", "^|").Replace("<", "^<").Replace(">", "^>");
				}
				// The command and arguments are joined and split again at the first space. For
				// "cmd.exe /C start" this gives FileName "cmd.exe" and Arguments " /C start
				// <url>". The caller must pass a non-empty command, or IndexOf returns -1 and
				// Substring throws.
				startInfo = startInfo + ' ' + arguments;
				arguments = startInfo.Substring(startInfo.IndexOf(' '));
				startInfo = startInfo.Substring(0, startInfo.IndexOf(' '));
				// In this mode the call blocks until the launcher exits and throws if it wrote
				// anything to stderr; otherwise Process.Start returns immediately.
				if (useShellExecuteFalse) {
					ErrorOutputCollector o = new ErrorOutputCollector();
					Process p = new Process();
					o.ErrorText = new StringBuilder();
					p.StartInfo.WorkingDirectory = Environment.SystemDirectory;
					p.StartInfo.UseShellExecute = false;
					p.StartInfo.FileName = startInfo;
					p.StartInfo.CreateNoWindow = createNoWindow;
					p.StartInfo.RedirectStandardError = true;
					p.StartInfo.Arguments = arguments;
					p.ErrorDataReceived += new DataReceivedEventHandler(o.OnErrorData);
					p.Start();
					p.BeginErrorReadLine();
					p.WaitForExit();
					p.Close();
					if (o.ErrorText.ToString() != "") {
						throw new System.Exception(o.ErrorText.ToString());
					}
				} else {
					Process.Start(startInfo, arguments);
				}
			} catch (IOException e) {
				// Only IOException is wrapped in a BleException; other failures propagate
				// unchanged.
				throw new BleException(e);
			}
		}

		private void Split(string initialData, string separator, NameValueList params_) {
			// Appends each token of initialData, split on separator, to params_.
			QueryParser st = new QueryParser(initialData, separator, false);
			while (st.l()) {
				params_.w(st.H());
			}
		}

		private void WaitSeconds(int delta) {
			// Waits until delta seconds have passed or Interrupt sets buo, calling WaitRemaining
			// on every pass.
			DateTimeValue sw = new DateTimeValue().AddSeconds(delta);
			while (!this.buo && sw.CompareTo2(DateTimeValue.Now()) > 0) {
				WaitRemaining();
			}
		}

		/// <summary>
		/// First device-flow step: posts client_id and an optional scope to the authorization URL
		/// buc. The device code goes into btu, expires_in into T, and interval replaces the polling
		/// interval bum.
		/// </summary>
		private void RequestDeviceCode() {
			if (IsEmpty(this.g))
				throw new BleException(803, "The ClientId property must be set before calling this method.");
			if (IsEmpty(this.buc))
				throw new BleException(802, "The ServerAuthURL property must be set before calling this method.");

			AdvertisementEncoder post = new AdvertisementEncoder();
			post.u("client_id=");
			post.ON(this.g);
			if (!IsEmpty(this.btv)) {
				post.u("&scope=");
				post.ON(this.btv);
			}

			PostForm(this.buc, post.N(), true);
			this.btu = GetParam("device_code");
			SetExpiresIn(GetParam("expires_in"));

			// retrieve polling interval from response if explicitly set
			string json_interval = GetParam("interval");
			if (!IsEmpty(json_interval)) {
				this.bum = this.t(json_interval);
			}
		}

		/// <summary>
		/// Polls the token endpoint until a token arrives or the server reports something other
		/// than authorization_pending. The body is built once and reposted unchanged.
		/// </summary>
		private void PollDeviceToken() {
			if (IsEmpty(this.g))
				throw new BleException(803, "The ClientId property must be set before calling this method.");
			if (IsEmpty(bud))
				throw new BleException(810, "The ServerTokenURL property must be set before calling this method.");
			if (IsEmpty(btu))
				throw new BleException(809, "No AuthorizationCode specified. Call GetAuthorizationURL first to populate AuthorizationCode automatically.");

			AdvertisementEncoder post = new AdvertisementEncoder();
			post.u("code=");
			post.ON(btu);
			post.u("&client_id=");
			post.ON(this.g);
			if (!IsEmpty(this.d)) {
				post.u("&client_secret=");
				post.ON(this.d);
			}
			post.u("&grant_type=");
			post.u(this.fl);

			// Seeding error with authorization_pending makes the first pass run. If T is already 0
			// or less, nothing is posted and the method throws 811 with that value.
			string error = "authorization_pending";
			// Each pass waits bum seconds, then subtracts bum from T: with T=600 and bum=5 there
			// are at most 120 posts. An interrupt or an exhausted T with the reply still pending
			// also ends in the 811 throw below.
			while (!this.buo && T > 0 && IsEmpty(btt) && EqualsIgnoreCase(error, "authorization_pending")) {
				WaitSeconds(bum);
				T -= bum;
				// checkForError is false, so server errors arrive through the error param instead
				// of an exception.
				PostForm(bud, post.N(), false);
				error = GetParam("error");
			}
			if (!IsEmpty(error)) {
				throw new BleException(811, "Error: " + error);
			}
		}

		/// <summary>
		/// Builds and posts the token request body for the current mode. In JWT mode (btz 4), bvd 1
		/// sends a client-credentials request with a client assertion and bvd 0 an assertion grant;
		/// any other bvd sends only the extra form variables. In every other mode the body carries
		/// the code or refresh token plus client authentication.
		/// </summary>
		private void RequestToken(bool refreshing) {
			if (this.btz != 4) {
				if (IsEmpty(this.g))
					throw new BleException(803, "The ClientId property must be set before calling this method.");
				// A refresh needs no code because h supplies the refresh token.
				if (!refreshing && IsEmpty(btu))
					throw new BleException(809, "No AuthorizationCode specified.");
			}
			if (IsEmpty(bud))
				throw new BleException(810, "The ServerTokenURL property must be set before calling this method.");

			AdvertisementEncoder post = new AdvertisementEncoder();
			if (this.btz == 4) {
				if (this.bvd == 1) {
					post.u("scope=");
					post.ON(this.btv);
					post.u("&client_id=");
					post.ON(this.g);
					post.u("&client_assertion_type=");
					post.ON("urn:ietf:params:oauth:client-assertion-type:jwt-bearer");
					post.u("&client_assertion=");
					post.ON(this.buu);
					if (!this.HasFormVar("grant_type")) {
						post.u("&grant_type=client_credentials");
					}
				} else if (this.bvd == 0) {
					post.u("assertion=");
					post.ON(this.buu);
					if (!this.HasFormVar("grant_type")) {
						post.u("&grant_type=");
						post.ON("urn:ietf:params:oauth:grant-type:jwt-bearer");
					}
				}
			} else {
				if (refreshing) {
					post.u("refresh_token=");
					post.ON(this.h);
				} else {
					post.u("code=");
					post.ON(this.btu);
					// redirect_uri is sent when set, or empty when bvh (IncludeEmptyRedirectURI)
					// is on.
					if (this.bub.Length > 0 || this.bvh) {
						post.u("&redirect_uri=");
						post.ON(this.bub);
					}
				}
				// With L (AuthMethod) 1 the client id and secret go through SetAuthScheme(0) as
				// user name and password instead of the body.
				if (this.L == 1) {
					this.SetAuthScheme(0);
					this.SetUserName(g);
					this.SetPassword(d);
				} else {
					post.u("&client_id=");
					post.ON(this.g);
					if (!IsEmpty(this.d)) {
						post.u("&client_secret=");
						post.ON(this.d);
					} else {
						// Without a secret, and with bvd 1 and a configured key, a signed JWT
						// client assertion is tried; if CreateJwt throws, the request goes out
						// without one.
						if (bvd == 1 && !DataUtil.hZ(bux)) {
							string jwt = "";
							try {
								jwt = this.CreateJwt();
							} catch (Exception e) {
							}
							if (jwt.Length > 0) {
								this.buu = jwt;
								post.u("&client_assertion_type=");
								post.ON("urn:ietf:params:oauth:client-assertion-type:jwt-bearer");
								post.u("&client_assertion=");
								post.ON(jwt);
							}
						}
					}
				}
				// The verifier must be the fh produced when the authorization URL was built;
				// calling GetAuthorizationUrl again replaces it.
				if (this.bup == 0 && this.B != 0) { // code_verifier for oauth
					post.u("&code_verifier=");
					post.ON(this.fh);
				}
				// A grant_type supplied among the form variables takes precedence over the
				// generated one.
				if (!this.HasFormVar("grant_type")) {
					post.u("&grant_type=" + (refreshing ? "refresh_token" : "authorization_code"));
				}
			}
			// With a service capability and API version configured, a default discovery resource
			// is stored as a form variable; it stays in bve and bvf for later requests.
			if (!IsEmpty(this.ff) && !IsEmpty(this.fr) && IsEmpty(this.GetResource())) {
				this.SetResource("https://api.office.com/discovery/");
			}
			for (int i = 0; i < this.bve.H(); i++) {
				post.u("&");
				post.u(this.bve.S(i));
				post.u("=");
				post.ON(this.bvf.S(i));
			}
			PostForm(bud, post.N(), true);
			// Only after a first, non-refresh token: discovery then calls RequestToken(true) with
			// the resource it found, so the recursion ends there.
			if (!refreshing && !IsEmpty(this.btt) && !IsEmpty(this.ff) && !IsEmpty(this.fr)) {
				this.DiscoverOffice365Service();
			}
		}

		/// <summary>
		/// Queries the service discovery endpoint with the new bearer token and picks the first
		/// entry whose capability and API version match ff and fr. The match sets fS and the
		/// resource, then the token is refreshed for that resource. Error 811 covers a non-JSON
		/// reply and 812 covers no match.
		/// </summary>
		private void DiscoverOffice365Service() {
			BleException e = null;
			string header = this.GetAuthorization();
			string service_resource = null;
			try {
				this.GetTls12Groups();
				this.SetAuthorization("Bearer " + DataUtil.A(3, this.btt));
				this.SetUrl("https://api.office.com/discovery/v2.0/me/services");
				this.ExecuteAction(1);
			} catch (BleException exc) {
				e = exc;
			} finally {
				// The caller's Authorization header is restored even when the request throws.
				this.SetAuthorization(header);
			}
			string res = ResponseReader.w(this.GetTransferredData());
			// A failed request is rethrown at once only when no body came back; otherwise the body
			// is parsed first and the exception is rethrown afterwards.
			if (e != null && IsEmpty(res))
				throw e;
			res = res.Trim();
			if (res.StartsWith("{", StringComparison.Ordinal)) {
				buh.w();
				buh.t(true);
				buh.w(true);
				buh.e(res);
				string path = "/json/value";
				if (buh.p(path)) {
					buh.u(path);
					int ec = buh.j();
					// Array elements are addressed 1-based, for example /json/value/[1].
					for (int i = 1; i <= ec; i++) {
						string node = path + "/[" + i.ToString() + "]";
						buh.u(node);
						string capability = ReadChildText("capability");
						string version = ReadChildText("serviceApiVersion");
						if (DataUtil.Jk(capability, this.ff) && DataUtil.Jk(version, this.fr)) {
							this.fS = ReadChildText("serviceEndpointUri");
							service_resource = ReadChildText("serviceResourceId");
							break;
						}
					}
				}
			} else {
				throw new BleException(811, "Unexpected response: " + res);
			}
			if (e != null) throw e;
			if (!IsEmpty(service_resource)) {
				SetResource(service_resource);
				RequestToken(true);
			} else {
				throw new BleException(812, "An Office 365 service matching the specified capability and API version could not be found.");
			}
		}

		/// <summary>
		/// Reads a child of the current buh node and steps back with "..", so the caller's position
		/// stays on the element; returns "" when the child is absent.
		/// </summary>
		private string ReadChildText(string pn) {
			string v = "";
			if (buh.p(pn)) {
				buh.u(pn);
				v = buh.r();
				buh.u("..");
			}
			return v;
		}

		/// <summary>
		/// Posts a URL-encoded form and loads every top-level JSON field of the reply into bua as a
		/// received param. It then applies access_token, refresh_token, token_type and expires_in.
		/// A non-JSON reply always throws 811, while a transport exception or error param is raised
		/// only when checkForError is true.
		/// </summary>
		private void PostForm(string uri, string formdata, bool checkForError) {
			BleException e = null;
			string res;
			try {
				this.SetPostData(DataUtil.ho(formdata));
				this.SetPostContentType("application/x-www-form-urlencoded");
				this.SetUrl(uri);
				this.ExecuteAction(2);
			} catch (BleException exc) {
				e = exc;
			}
			res = ResponseReader.w(this.GetTransferredData());
			if (e != null && IsEmpty(res))
				throw e;

			// Clearing bua also drops params set for the authorization URL.
			bua.Clear();
			res = res.Trim();
			if (res.StartsWith("{", StringComparison.Ordinal)) {
				buh.w();
				buh.t(true);
				buh.w(true);
				buh.e(res);
				buh.u("/");
				JsonNode n = buh.bpa.Y();
				while (n != null) {
				    bua.Add(new ResponseParam(n.e(), n.TF(), false));
					n = n.N();
				}
			} else {
				throw new BleException(811, "Unexpected response: " + res);
			}
			for (int i = 0; i < this.bua.Count; i++) {
				ResponseParam param = (ResponseParam)bua[i];
				if (!param.e()) { // param not set by us
					string key2 = param.H().ToLower(CultureInfo.InvariantCulture);
					if (key2.Equals("access_token")) {
						SetAccessToken(param.G());
						string[] parts = DataUtil.G(this.btt, ".");
						// A token with three dot-separated parts is treated as a JWT, and its
						// middle part is padded to a multiple of 4. A length of 10 gets "==", 11
						// gets "=", and 12 gets nothing.
						if (parts.Length == 3 && DataUtil.hN(DataUtil.hb(parts[1]))) { // attempt to parse token payload
							if(parts[1].Length % 4 == 2) {
								parts[1] += "==";
							} else if(parts[1].Length % 4 == 3)
							{
								parts[1] += "=";
							}
							try {
								// The decoded payload is kept in buv and loaded into bui for the
								// JWTX settings in XD; if decoding fails, this param is skipped
								// and buv keeps its earlier value.
								this.buv = DataUtil.hf(DataUtil.t(parts[1]));
							} catch (System.Exception e1) {
								continue;
							}
							this.bui.w();
							this.bui.t(true);
							this.bui.w(true);
							this.bui.e(this.buv);
						}
					} else if (key2.Equals("refresh_token")) {
						this.SetAuthorizationString(param.G());
					} else if (key2.Equals("token_type")) {
						SetTls13KeyShareGroups(param.G());
					} else if (key2.Equals("expires_in")) {
						SetExpiresIn(param.G());
					}
				}
			}
			if (checkForError) {
				if (e != null) throw e;
				String err = GetParam("error");
				if (!IsEmpty(err)) {
					// For admin consent (bup 4) the error_description is appended when present.
					if (bup == 4) {
						string desc = GetParam("error_description");
						throw new BleException(811, "Error: " + err + (desc.Length > 0 ? ", description: " + desc : ""));
					} else {
						throw new BleException(811, "Error: " + err);
					}
				}
			}
		}

		private void AuthorizeWithBrowser(bool headlessFlow, bool genRedirectURL) {
			if (!GetUseNtlmV2())
				throw new BleException(816, "AllowLaunchBrowser is false, launch browser failed.");
			if (IsEmpty(bub) || genRedirectURL) {
				if (!this.n.GetThreadUICulture()) StartWebServer();
				if (IsEmpty(bub)) bub = (GetThreadCulture() ? "https" : "http") + "://" + bug + ":" + CaptureMasterThread();
			}
			// btx true means the URL is rebuilt; it is set back to true afterwards, so a caller
			// that cleared it affects only this call.
			if (btx) btw = GetAuthorizationUrl();
			btx = true;

			string[] windowsStartInfos = new string[] { GetBrowserCommand() };
			// In mode 3 the default command is cleared, so nothing is launched unless the
			// LaunchBrowser handler supplies a command.
			if(this.btz == 3) windowsStartInfos[0] = "";
			string[] result0 = new string[] { this.btw };
			this.FireLaunchBrowser(result0, windowsStartInfos);
			this.btw = result0[0];

			if (!IsEmpty(windowsStartInfos[0])) {
				this.LogInfo("Launching a browser with the authorization URL: " + this.btw);
				LaunchBrowser(windowsStartInfos[0], this.btw, true, m);
			}

			if (n.GetThreadUICulture()) {
				// bun is a deadline O*TimeoutMultiplier past BufferUtil.IQ(); O of 0 disables the
				// timeout.
				n.H(true);
				if (O > 0)
					bun = BufferUtil.IQ() + O * TimeoutMultiplier;

				// HandleWebRequest calls n.H(false) after serving the callback, which ends this
				// loop; an interrupt does the same through buo.
				while (n.GetUseMasterThread() && !buo) {
					WaitRemaining();
					n.WaitRemaining();
					if (buo) {
						n.H(false);
					}
					if(O > 0)
					{
						if(BufferUtil.IQ() > bun)
						{
							n.H(false);
							this.GetAllowPlatformAes();
							throw new BleException(201, "Timeout.");
						}
					}
				}
				// buf (ReUseWebServer) keeps the server running after the flow.
				if (!buf) this.GetAllowPlatformAes();
			} else if(!headlessFlow) {
				// With the server inactive and no headless flow, nothing can deliver the code,
				// hence 809.
				throw new BleException(809, "The AuthorizationCode property must be set before calling this method.");
			}
		}

		private void AuthorizeWebServer() {
			// Returns early when a token already exists; otherwise a missing code is fetched
			// through the browser, then exchanged.
			if (!IsEmpty(btt)) return; // skip if already have access token
			if (IsEmpty(btu)) {
				this.AuthorizeWithBrowser(false, false);
			}
			this.RequestToken(false);
		}

		private void AuthorizeClient() {
			if (!IsEmpty(btt)) return; // skip if already have access token
			// Without a code, the authorization URL is still prepared in btw (readable through
			// AuthorizationURL) before 809 is thrown.
			if (IsEmpty(btu)) {
				if (this.btx) btw = GetAuthorizationUrl();
				this.btx = true;
				throw new BleException(809, "The AuthorizationCode property must be set before calling this method.");
			}
			this.RequestToken(false);
		}

		private void AuthorizeJwt() {
			if (!IsEmpty(btt)) return; // skip if already have access token
			// In mode 4, RequestToken skips the client id and code checks, so only the assertion
			// and token URL are needed.
			buu = this.CreateJwt();
			this.RequestToken(false);
		}

		/// <summary>
		/// Builds a signed JWT as header.claims.signature, each part encoded with DataUtil.A(14,
		/// ...). Empty claims such as an unset scope or audience are left out by AppendJsonField.
		/// For bvd 1, issuer and subject default to the client id and the header carries the
		/// certificate's x5t.
		/// </summary>
		private String CreateJwt() {
			string _Issuer = bvb;
			string _Subject = bva;
			if (this.bvd == 1) { // issuer/subject default to clientid
				if (DataUtil.hZ(_Issuer)) {
					_Issuer = this.g;
				}
				if (DataUtil.hZ(_Subject)) {
					_Subject = this.g;
				}
			}

			String jwt = "";
			JsonWriter hdr = new JsonWriter();
			BeginJsonObject(hdr);
			AppendJsonField("typ", "JWT", hdr);
			AppendJsonField("alg", Z, hdr);
			if (this.bvd == 1) {
				Certificate cert = new Certificate(buw, bux, buy, buz);
				AppendJsonField("x5t", DataUtil.b(DataUtil.hW(cert.GetIssuerKeyId())), hdr);
			}
			EndJsonObject(hdr);
			jwt = DataUtil.A(14, hdr.Y());

			// iat is whole seconds; exp is iat plus v, so iat=1000 with v=3600 gives exp=4600.
			long iat = DateTimeValue.Now().ToUnixMilliseconds() / 1000;
			// JWT claims
			JsonWriter claims = new JsonWriter();
			BeginJsonObject(claims);
			AppendJsonField("iss", _Issuer, claims);
			AppendJsonField("scope", btv, claims);
			AppendJsonField("aud", bvc, claims);
			AppendJsonField("iat", iat, claims);
			AppendJsonField("exp", iat + v, claims);
			AppendJsonField("sub", _Subject, claims);
			EndJsonObject(claims);
			jwt = jwt + "." + DataUtil.A(14, claims.Y());

			// Only RS256 is signed; any other Z value, including one set through
			// JWTSignatureAlgorithm, fails with 814.
			if (!IsEmpty(Z) && DataUtil.Jk(Z, "RS256")) {
				jwt = jwt + "." + DataUtil.hU(DataUtil.Y(14, SignJwt(jwt, buw, bux, buy, buz)));
			} else {
				throw new BleException(814, "Invalid JWT signature algorithm.");
			}

			return jwt;
		}

		/// <summary>
		/// Implicit grant: it follows the same browser steps as AuthorizeWithBrowser, but the
		/// launcher is not awaited and no error is raised when the server is inactive. The token
		/// itself arrives through HandleWebRequest.
		/// </summary>
		private void AuthorizeImplicit() {
			if (!IsEmpty(btt)) return; // skip if already have access token
			if (!GetUseNtlmV2())
				throw new BleException(816, "AllowLaunchBrowser is false, launch browser failed.");
			if (IsEmpty(bub)) {
				if (!this.n.GetThreadUICulture()) StartWebServer();
				this.bub = (GetThreadCulture() ? "https" : "http") + "://" + bug + ":" + CaptureMasterThread();
			}
			if (btx) btw = GetAuthorizationUrl();
			btx = true;

			string[] windowsStartInfos = new string[] { GetBrowserCommand() };
			if (this.btz == 3) windowsStartInfos[0] = "";
			string[] result0 = new string[] { this.btw };
			this.FireLaunchBrowser(result0, windowsStartInfos);
			this.btw = result0[0];

			if (!IsEmpty(windowsStartInfos[0])) {
				this.LogInfo("Launching a browser with the authorization URL: " + this.btw);
				LaunchBrowser(windowsStartInfos[0], this.btw, false, m);
			}

			if (n.GetThreadUICulture()) {
				n.H(true);
				if (O > 0)
					bun = BufferUtil.IQ() + O * TimeoutMultiplier;

				while (n.GetUseMasterThread() && !buo) {
					WaitRemaining();
					n.WaitRemaining();
					if (buo) {
						n.H(false);
					}
					if (O > 0)
					{
						if (BufferUtil.IQ() > bun)
						{
							n.H(false);
							this.GetAllowPlatformAes();
							throw new BleException(201, "Timeout.");
						}
					}
				}
				if (!buf) this.GetAllowPlatformAes();
			}
		}

		private void AuthorizePassword() {
			AdvertisementEncoder p = new AdvertisementEncoder();
			// With a separate user name bty, g goes as client_id; otherwise g itself is sent as
			// the user name.
			if (bty.Length > 0) {
				p.u("client_id=");
				p.ON(this.g);
				p.u("&username=");
				p.ON(bty);
			} else {
				p.u("username=");
				p.ON(this.g);
			}
			p.u("&password=");
			p.ON(this.d);
			if (btv.Length > 0) {
				p.u("&scope=");
				p.ON(btv);
			}
			if (!this.HasFormVar("grant_type")) {
				p.u("&grant_type=password");
			}
			for (int i = 0; i < this.bve.H(); i++) {
				p.u("&");
				p.u(this.bve.S(i));
				p.u("=");
				p.ON(this.bvf.S(i));
			}
			// The credentials are also set for HTTP authentication only for this post and always
			// cleared afterwards.
			try {
				this.SetUserName((bty.Length > 0) ? bty : this.g);
				this.SetPassword(this.d);
				PostForm(this.bud, p.N(), true);
			} finally {
				this.SetUserName("");
				this.SetPassword("");
			}
		}

		/// <summary>
		/// Client-credentials grant; separators are added only once the body is non-empty, so a
		/// user-supplied grant_type does not leave a leading "&amp;".
		/// </summary>
		private void AuthorizeClientCredentials() {
			AdvertisementEncoder p = new AdvertisementEncoder();
			if (!this.HasFormVar("grant_type")) {
				p.u("grant_type=client_credentials");
			}
			if (btv.Length > 0) {
				if (p.f() > 0) {
					p.u("&");
				}
				p.u("scope=");
				p.ON(btv);
			}
			for (int i = 0; i < this.bve.H(); i++) {
				if (p.f() > 0) {
					p.u("&");
				}
				p.u(this.bve.S(i));
				p.u("=");
				p.ON(this.bvf.S(i));
			}
			try {
				// C (IncludeClientCredsInBody) puts the id and secret in the body; otherwise they
				// are sent as HTTP credentials and cleared after the post.
				if (this.C) {
					p.u("&client_id=");
					p.ON(this.g);
					p.u("&client_secret=");
					p.ON(this.d);
				} else {
					this.SetUserName(g);
					this.SetPassword(d);
				}
				PostForm(bud, p.N(), true);
			} finally {
				this.SetUserName("");
				this.SetPassword("");
			}
		}

		/// <summary>
		/// Exact, case-sensitive match on form variable names.
		/// </summary>
		private bool HasFormVar(string pn) {
			for (int i = 0; i < this.bve.H(); i++) {
				if (this.bve.S(i).Equals(pn)) {
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Admin consent: the URL is built here and btx is cleared so AuthorizeWithBrowser uses it
		/// instead of rebuilding it; the caller's btx is restored afterwards. The redirect handler
		/// must have stored a tenant in fg, or 812 is thrown.
		/// </summary>
		private void AuthorizeAdminConsent() {
			this.btw = GetAuthorizationUrl();
			bool wf = btx;
			try {
				this.btx = false;
				AuthorizeWithBrowser(false, true);
			} finally {
				this.btx = wf;
			}

			if (this.fg.Length == 0)
				throw new BleException(812, "Failed to get tenant");
		}

		/// <summary>
		/// Loads the certificate from store type, store, password and subject and signs the UTF-8
		/// input with SHA-256; any failure becomes error 815 carrying the inner message.
		/// </summary>
		private static byte[] SignJwt(string input, int jwtcs, string jwtca, string jwtcp, string jwtcsu) {
			byte[] sig = null;
			try {
				Certificate cert = new Certificate(jwtcs, jwtca, jwtcp, jwtcsu);
				sig = CryptoUtil.J(CertUtil.Qn(cert), DataUtil.ho(input), "sha256");
			} catch (System.Exception e) {
				throw new BleException(e, 815, "The JWT signature operation failed: " + BleException.MessageOf(e));
			}
			return sig;
		}

		/// <summary>
		/// Writes "k":value, with a trailing comma that EndJsonObject removes. Strings are quoted
		/// and other values such as a long are written bare: ("iat", 1000L) gives "iat":1000, and
		/// null or "" is skipped.
		/// </summary>
		private static void AppendJsonField(string k, object v, JsonWriter c) {
			if (v == null || (v is string && "".Equals(v))) return;

			c.IX("\"").IX(k).IX("\":");
			if (v is string) {
				c.IX("\"");
			}
			c.IX(EscapeJson(v == null ? "" : v.ToString()));
			if (v is string) {
				c.IX("\"");
			}
			c.IX(",");
		}

		private static void BeginJsonObject(JsonWriter c) {
			c.IX("{");
		}

		/// <summary>
		/// Drops a trailing comma before closing, so {"a":"b", becomes {"a":"b"}, and an empty
		/// object stays {}.
		/// </summary>
		private static void EndJsonObject(JsonWriter c) {
			if (c.S() > 0 && c.IW(c.S() - 1) == ',') {
				c.Iv(c.S() - 1);
			}
			c.IX("}");
		}

		/// <summary>
		/// Escapes quote, backslash, slash and \n \r \t \b \f: a/b"c becomes a\/b\"c. Other
		/// characters pass through unchanged.
		/// </summary>
		private static string EscapeJson(string s) {

			string s2 = "";
			for (int i = 0; i < s.Length; i++) {
				char ch = s[i];
				if (ch == '\"') s2 += "\\\"";
				else if (ch == '\n') s2 += "\\n";
				else if (ch == '\r') s2 += "\\r";
				else if (ch == '\t') s2 += "\\t";
				else if (ch == '\b') s2 += "\\b";
				else if (ch == '\f') s2 += "\\f";
				else if (ch == '/') s2 += "\\/";
				else if (ch == '\\') s2 += "\\\\";
				else s2 += "" + ch;
			}

			return s2;
		}

		/// <summary>
		/// Returns "" both when the path is absent and when the reader throws.
		/// </summary>
		private static string ReadJsonPath(JsonReader m, string path) {
			try {
				if (m.p(path)) {
					m.u(path);
					return m.r();
				}
			} catch (Exception e) {
			}
			return "";
		}

		/// <summary>
		/// The stored RS256 is reported as "RSA-SHA256"; SetJwtAlgorithm maps it back, and any
		/// other value is kept as given.
		/// </summary>
		private string GetJwtAlgorithm() {
			string value = Z;
			if (EqualsIgnoreCase(value, "RS256")) return "RSA-SHA256";
			return value;
		}

		private void SetJwtAlgorithm(string value) {
			if (EqualsIgnoreCase(value, "RSA-SHA256")) Z = "RS256";
			else Z = value;
		}

		/// <summary>
		/// Device flow in two calls. The first has no code: GetAuthorizationUrl runs
		/// RequestDeviceCode, which fills btu, puts the verification URL in btw and throws 809.
		/// After the user has approved, the next call polls.
		/// </summary>
		private void AuthorizeDevice() {
			if (!IsEmpty(btt)) return; // skip if already have access token
			if (IsEmpty(btu)) {
				btw = this.GetAuthorizationUrl();
				throw new BleException(809, "DeviceUserCode must be set before calling this method.");
			}
			PollDeviceToken();
		}

		/// <summary>
		/// The resource lives as the "resource" form variable: an existing entry is overwritten,
		/// else the name and value are appended to both lists so their indices stay aligned.
		/// </summary>
		private void SetResource(string value) {
			int idx = this.bve.i("resource");
			if (idx > -1) {
				this.bvf.q(idx, value);
			} else {
				this.bve.w("resource");
				this.bvf.w(value);
			}
		}

		private string GetResource() {
			int idx = this.bve.i("resource");
			if (idx > -1) {
				return this.bvf.S(idx);
			} else return "";
		}

		/// <summary>
		/// 32 random bytes are base64-encoded into 44 characters and cut at the first "=", leaving
		/// 43, then made URL-safe. B 1 returns the verifier itself and B 2 the unpadded base64url
		/// SHA-256 of it. Any other B, or a hashing failure, gives "", which AddParam ignores.
		/// </summary>
		private string CreateCodeChallenge() {
			fh = DataUtil.b(CryptoUtil.G(32));
			// b64 encoded string with padding removed
			fh = DataUtil.G(fh, "=")[0];
			// url-encoded by changing + -> - and / -> _
			fh = fh.Replace("+", "-");
			fh = fh.Replace("/", "_");
			if (B == 1) {
				return fh;
			}
			else if (B == 2) {
				string s_out = "";
				try {
					byte[] hash = CryptoUtil.M("SHA256", DataUtil.hm(fh));
					s_out = DataUtil.G(DataUtil.b(hash), "=")[0].Replace("+", "-").Replace("/", "_");
				} catch (Exception e) {
				}
				return s_out;
			} else {
				return "";
			}
		}

		public string GetAuthorizationToken() {
			// Clears a previous interrupt so it does not cancel this request.
			buo = false;
			if (IsEmpty(this.h)) {
				// btz 0 and 3 dispatch on the grant type; 1 is the client flow, 2 the device flow
				// and 4 JWT; any other btz reaches the checks below without a request.
				switch (this.btz) {
					case 0:
					case 3:
						switch (this.bup) {
							case 1: AuthorizeImplicit(); break;
							case 2: this.AuthorizePassword(); break;
							case 3: this.AuthorizeClientCredentials(); break;
							// Admin consent yields a tenant rather than a token, so it returns ""
							// and skips the token checks.
							case 4: this.AuthorizeAdminConsent(); return "";
							case 0: default: AuthorizeWebServer(); break;
						}
						break;
					case 1: this.AuthorizeClient(); break;
					case 2: this.AuthorizeDevice(); break;
					case 4:
						this.AuthorizeJwt();
						break;
				}
			} else {
				RequestToken(true);
			}
			if (GetRecordToFile() && IsEmpty(this.btt)) throw new BleException(801, "The server did not return an access token.");
			if (this.buj != 0) throw new BleException(806, "Unsupported token type. Only the Bearer token type is allowed.");
			// The token is passed through DataUtil.A(3, ...) when bvm (EncodeBearerToken) is on.
			return "Bearer " + (this.bvm ? DataUtil.A(3, this.btt) : this.btt);
		}

		/// <summary>
		/// Builds the authorization URL from params flagged as set by us in bua. For admin consent
		/// the base URL is fixed; for the device flow it performs the device-code request instead.
		/// </summary>
		public string GetAuthorizationUrl() {
			if (IsEmpty(g))
				throw new BleException(803, "The ClientId property must be set before calling this method.");

			AdvertisementEncoder url = new AdvertisementEncoder();

			// multi tenant admin consent 
			if (this.bup == 4) {
				url.A("https://login.microsoftonline.com/common/adminconsent?");
				AddParam("client_id", g);
				AddParam("redirect_uri", bub);
				AddParam("state", buq);
				for (int i = 0; i < this.bua.Count; i++) {
					ResponseParam p = (ResponseParam)this.bua[i];
					if (p.e()) {
						url.ON(p.H());
						url.r('=');
						url.ON(p.G());
						url.r('&');
					}
				}
				// Removes the final "&"; client_id is always added because g is non-empty, so
				// there is always at least one param.
				url.OI(url.f() - 1);
				return url.N();
			}

			if (IsEmpty(buc))
				throw new BleException(802, "The ServerAuthURL property must be set before calling this method.");

			if (this.btz == 2) {
				this.RequestDeviceCode();
				if (DataUtil.hZ(this.GetParam("verification_url"))) {
					// Prefers verification_url and falls back to verification_uri.
					return this.GetParam("verification_uri");
				} else {
					return this.GetParam("verification_url");
				}
			} else {
				url.A(this.buc);
				// An endpoint that already has a query, such as ".../auth?tenant=x", gets "&"
				// instead of "?".
				url.r(this.buc.IndexOf("?", StringComparison.Ordinal) < 0 ? '?' : '&');
				AddParam("client_id", this.g);
				if (DataUtil.hZ(this.I)) {
					AddParam("response_type", this.IsGrantType(1) ? "token" : "code");
				} else {
					AddParam("response_type", this.I);
				}
				AddParam("redirect_uri", this.bub);
				AddParam("scope", this.btv);
				AddParam("state", this.buq);

				// The challenge is added only for the web-server grant with B set; the method
				// param is sent only for S256, so B 1 sends the plain challenge without a method.
				if (bup == 0 && B != 0) { // code_challenge for oauth
					AddParam("code_challenge", CreateCodeChallenge());
					if(B == 2) AddParam("code_challenge_method", "S256");
				}
				for (int i = 0; i < this.bua.Count; i++) {
					ResponseParam p = (ResponseParam)this.bua[i];
					if (p.e()) { // param set by us
						url.ON(p.H());
						url.r('=');
						url.ON(p.G());
						url.r('&');
					}
				}
				url.OI(url.f() - 1);
				return url.N();
			}
		}

		public bool GetUseNtlmV2() {
			// J gates every browser launch; when false, the browser flows throw 816.
			return this.J;
		}

		public void OnRequestHeaders(int connectionId, string dataFormat, string username, string password, string remoteHost, string remoteIP, string[] headerFieldArray, string[] headerValueArray, long[] headerValueLengthArray, long[] headerValueOffsetArray) {
		}

		public void OnRequest(int connectionId, string dataFormat, string username, string password, string remoteHost, string remoteIP, string requestURI, string requestFilepath, long requestContentLength, long requestHeadersLength) {
		}

		public void StartWebServer() {
			// Starts the embedded server on host bug and the configured local port.
			this.n.H(this.bug, this.CaptureMasterThread());
		}

		public void GetAllowPlatformAes() {
			n.GetNtlmLog();
		}

		public override void Reset() {
			// Restores defaults, empties the post data, then runs the base action 4.
			ResetDefaults();
			this.SetPostData(EmptyBytes.h);
			ExecuteAction(4);
		}

		public override void Interrupt() {
			// buo ends the wait loops in WaitSeconds, PollDeviceToken and the browser flows.
			buo = true;
			base.Interrupt();
		}

		/// <summary>
		/// Validates the token by GETting the token-info URL with access_token appended. Every
		/// top-level JSON field is stored, lowercased name and value, in bus and but, and an
		/// "error" field is remembered. A failed request with a body is rethrown with its code and
		/// that error text as the message.
		/// </summary>
		public void GetSslProvider() {
			but.Clear();
			bus.Clear();
			BleException e = null;
			string res;
			try {
				this.SetPostData(EmptyBytes.h);
				SetUrl(bur + "?access_token=" + CloseRecordFile());
				ExecuteAction(1);
			} catch (BleException exc) {
				e = exc;
			}
			res = ResponseReader.w(this.GetTransferredData());
			if (e != null && IsEmpty(res))
				throw e;

			string errorCode = "";
			res = res.Trim();

			if (res.StartsWith("{", StringComparison.Ordinal)) {
				buh.w();
				buh.t(true);
				buh.w(true);
				buh.e(res);
				buh.u("/");
				JsonNode n = buh.bpa.Y();
				while (n != null) {
					string key2 = n.e().ToLower(CultureInfo.InvariantCulture);
					string value = n.TF();
					if (key2.Equals("error")) {
						errorCode = value;
					}
					bus.Add(key2);
					but.Add(value);
					n = n.N();
				}
			} else {
				throw new BleException(811, "Unexpected response: " + res);
			}
			if (e != null) throw new BleException(e.ErrorCode(), errorCode);
		}

		/// <summary>
		/// Configuration dispatch. Each branch returns the stored value when e.Y() is true and
		/// otherwise stores the value from e, and unknown names go to base.XD. Read-only names are
		/// matched together with e.Y(), so an attempt to set one falls through to later branches
		/// and finally to the base.
		/// </summary>
		override protected internal string XD(ConfigLine e) {
			if (e.u("AuthorizationURL")) {
				if (e.Y()) return this.btw;
				this.btw = e.V();
				// A non-empty URL clears btx so the next flow uses this URL as given; an empty one
				// makes flows rebuild it.
				this.btx = IsEmpty(this.btw);
			} else if (e.u("WebServerHost")) {
				if (e.Y()) return this.bug;
				this.bug = e.V();
			} else if (e.u("ReUseWebServer")) {
				if (e.Y()) return this.buf.ToString();
				this.buf = e.d();
			} else if (e.u("AuthorizationTokenType")) {
				if (e.Y()) return this.GetTimeout();
				this.SetTls13KeyShareGroups(e.V());
			} else if (e.u("WebServerResponse")) {
				if (e.Y()) return this.MarkWriteStart();
				this.SetWebServerResponse(e.V());
			} else if (e.u("WebServerFailedResponse")) {
				if (e.Y()) return this.GetReuseSslSession();
				this.PutUrl(e.V());
			} else if (e.u("PollingInterval")) {
				if (e.Y()) return this.bum.ToString();
				this.bum = e.x();
			} else if (e.u("BrowserResponseTimeout")) {
				if (e.Y()) return this.O.ToString();
				this.O = e.x();
			} else if (e.u("DeviceUserCode") && e.Y()) { // readonly property
				return GetParam("user_code");
			} else if (e.u("TokenInfoURL")) {
				if (e.Y()) {
					return this.bur ?? "";
				}
				this.bur = e.j();
			} else if (e.u("ValidateToken")) {
				// Any access to ValidateToken, read or write, runs the token-info request and
				// returns "".
				this.GetSslProvider();
			} else if (e.u("TokenInfoFieldCount")) {
				if (e.Y()) {
					return this.bus.Count.ToString();
				}
			} else if (e.u("TokenInfoFieldName")) {
				if (e.Y()) {
					return bus[e.S()]?.ToString() ?? "";
				}
			} else if (e.u("TokenInfoFieldValue")) {
				if (e.Y()) {
					return but[e.S()]?.ToString() ?? "";
				}
			} else if (e.u("JWTCertStoreType")) {
				if (e.Y()) return this.buw.ToString();
				this.buw = e.x();
			} else if (e.u("JWTCertStore")) {
				if (e.Y()) return this.bux;
				this.bux = e.V();
			} else if (e.u("JWTCertStorePassword")) {
				if (e.Y()) return this.buy;
				this.buy = e.V();
			} else if (e.u("JWTCertSubject")) {
				if (e.Y()) return this.buz;
				this.buz = e.V();
			} else if (e.u("JWTIssuer")) {
				if (e.Y()) return this.bvb;
				this.bvb = e.V();
			} else if (e.u("JWTAudience")) {
				if (e.Y()) return this.bvc;
				this.bvc = e.V();
			} else if (e.u("JWTSubject")) {
				if (e.Y()) return this.bva;
				this.bva = e.V();
			} else if (e.u("JWTSignatureAlgorithm")) {
				if (e.Y()) return GetJwtAlgorithm();
				SetJwtAlgorithm(e.V());
			} else if (e.u("JWTValidityTime")) {
				if (e.Y()) return this.v.ToString();
				this.v = e.x();
			} else if (e.u("JWTCertStoreB64Encoded")) {
				if (e.Y()) return this.GetJwtCertStoreData();
				this.SetJwtCertStoreData(e.V());
			} else if (e.u("JWTServiceProvider")) {
				if (e.Y()) return this.bvd.ToString();
				this.bvd = e.x();
			} else if (e.u("JWTPayload")) {
				if (e.Y()) {
					return this.buv;
				}
			} else if (e.u("JWTXPath")) {
				if (e.Y()) return this.bui.k();
				this.bui.u(e.V());
			} else if (e.u("JWTXText")) {
				if (e.Y()) {
					return this.bui.r();
				}
			} else if (e.u("JWTXChildCount")) {
				if (e.Y()) return this.bui.j().ToString();
			} else if (e.u("JWTXChildName")) {
				if (e.Y()) {
					int idx = e.S();
					if (idx >= 0 && idx < bui.j()) return ((JsonNode)bui.e()[idx]).e();
				}
			} else if (e.u("JWTXChildXText")) {
				if (e.Y()) {
					int idx = e.S();
					if (idx >= 0 && idx < bui.j()) return ((JsonNode)bui.e()[idx]).TF();
				}
			} else if (e.u("JWTXElement")) {
				if (e.Y()) return this.bui.l();
			} else if (e.u("JWTXParent")) {
				if (e.Y()) return this.bui.p();
			} else if (e.u("JWTXSubTree")) {
				if (e.Y()) return this.bui.t();
			} else if (e.u("FormVarCount")) {
				if (e.Y()) return this.bve.H().ToString();
				// Resizing both lists together keeps names and values aligned.
				int size = e.x();
				this.bve.N(size);
				this.bvf.N(size);
			} else if (e.u("FormVarValue")) {
				int idx = e.S();
				// An index past the end returns "" for reads and ignores writes.
				if (idx >= this.bvf.H()) return "";
				if (e.Y()) {
					return this.bvf.S(idx);
				}
				this.bvf.q(idx, e.V());
				return "";
			} else if (e.u("FormVarName")) {
				int idx = e.S();
				if (idx >= this.bve.H()) return "";
				if (e.Y()) {
					return this.bve.S(idx);
				}
				this.bve.q(idx, e.V());
				return "";
			} else if (e.u("Office365Resource")) {
				if (e.Y()) {
					return GetResource();
				}
				SetResource(e.V());
				return "";
			} else if (e.u("Office365ServiceCapability")) {
				if (e.Y()) {
					return this.ff;
				}
				this.ff = e.V();
				return "";
			} else if (e.u("Office365ServiceAPIVersion")) {
				if (e.Y()) {
					return this.fr;
				}
				this.fr = e.V();
				return "";
			} else if (e.u("Office365ServiceEndpoint")) {
				if (e.Y()) {
					return this.fS;
				}
				return "";
			} else if (e.u("IncludeEmptyRedirectURI")) {
				if (e.Y()) {
					return this.bvh ? "True" : "False";
				}
				this.bvh = e.d();
			} else if (e.u("AccessTokenExp") && e.Y()) { // readonly property
				return this.DetachEvents().ToString();
			} else if (e.u("AuthMethod")) {
				if (e.Y()) return this.L.ToString();
				this.L = e.x();
			} else if (e.u("CodeChallengeMethod") || e.u("PKCEChallengeEncoding")) {
				if (e.Y()) return this.B.ToString();
				this.B = e.x();
			} else if (e.u("DeviceGrantType")) {
				if (e.Y()) return this.fl;
				this.fl = e.V();
			} else if (e.u("CreateNoWindow")) {
				if (e.Y()) return this.m.ToString();
				this.m = e.d();
			} else if (e.u("EncodeBearerToken")) {
				if (e.Y()) {
					return this.bvm ? "True" : "False";
				}
				this.bvm = e.d();
			} else if (e.u("ResponseSuccessHeading")) {
				if (e.Y()) return this.fA;
				this.fA = e.j();
				// Changing the success text clears only the cached success page so it is rebuilt
				// with the new text.
				this.buk = "";
			} else if (e.u("ResponseSuccessMessage")) {
				if (e.Y()) return this.fq;
				this.fq = e.j();
				this.buk = "";
			} else if (e.u("ResponseFailureHeading")) {
				if (e.Y()) return this.fc;
				this.fc = e.j();
				this.bul = "";
			} else if (e.u("ResponseFailureMessage")) {
				if (e.Y()) return this.fu;
				this.fu = e.j();
				this.bul = "";
			} else if (e.u("ResponseHelpURL")) {
				if (e.Y()) return this.fy;
				this.fy = e.j();
				// Links and images appear on both pages, so both caches are cleared.
				ClearResponsePages();
			} else if (e.u("ResponseLicenseURL")) {
				if (e.Y()) return this.fI;
				this.fI = e.j();
				ClearResponsePages();
			} else if (e.u("ResponseCompanyURL")) {
				if (e.Y()) return this.fV;
				this.fV = e.j();
				ClearResponsePages();
			} else if (e.u("ResponseProductURL")) {
				if (e.Y()) return this.fM;
				this.fM = e.j();
				ClearResponsePages();
			} else if (e.u("ResponseProductImage")) {
				if (e.Y()) return this.fb;
				this.fb = e.j();
				ClearResponsePages();
			} else if (e.u("ResponseCompanyImage")) {
				if (e.Y()) return this.fP;
				this.fP = e.j();
				ClearResponsePages();
			} else if (e.u("Microsoft365AdminConsentTenant") && e.Y()) { // readonly property
				return this.fg;
			} else if (e.u("Microsoft365AdminConsentError") && e.Y()) { // readonly property
				return this.fw;
			} else if (e.u("Microsoft365AdminConsentErrorDesc") && e.Y()) { // readonly property
				return this.fd;
			} else if (e.u("Username") || e.u("PasswordGrantUsername")) {
				if (e.Y()) return this.bty;
				this.bty = e.j();
			} else if (e.u("IncludeClientCredsInBody")) {
				if (e.Y()) return this.C.ToString();
				this.C = e.d();
			}
			else if (e.u("PKCEVerifier")) {
				if (e.Y()) return this.GetUseCustomEventQueue();
				this.SetPkceVerifier(e.V());
			}
			else {
				return base.XD(e);
			}
			return "";
		}

		/// <summary>
		/// After every base wait, even one that throws, bue.H() is called when running on
		/// MasterThread and bue.G() is false; WaitForWebRequest keeps the other thread blocked
		/// until bue.G() turns true.
		/// </summary>
		internal override void WaitForTimeout(int i) {
			try {
				base.WaitForTimeout(i);
			}
			finally {
				if (SystemHelper.CurrentThread() == MasterThread && !bue.G()) {
					bue.H();
				}
			}
		}

		void WaitForWebRequest() {
			// Wakes the waiters on crr, then rechecks bue.G() every 20 ms until it turns true, and
			// wakes them again before leaving.
			lock (crr) {
				SystemHelper.PulseAll(crr);
				while (!bue.G()) {
					SystemHelper.WaitMonitor(crr, 20);
				}
				SystemHelper.PulseAll(crr);
			}
		}

		private void ClearResponsePages() {
			buk = "";
			bul = "";
		}

		/// <summary>
		/// Builds the HTML result page with title in the head and heading and message in the body.
		/// The product and logo blocks appear only when their images are set, fy is linked as Help
		/// and fI as License.
		/// </summary>
		private string BuildResponsePage(string title, string message) {
			string product = "";
			string license = (fy.Length > 0) ? ("            <a href=\"" + fy + "\" target=\"_blank\">Help</a>\n") : "";
			string help = (fI.Length > 0) ? ("            <a href=\"" + fI + "\" target=\"_blank\">License</a>\n") : "";

			if (fb.Length > 0) {
				product = "            <div class=\"product-icon\">\n" +
				          "              <a href=\"" + fM + "\">\n" +
				          "                " + GetAllowWeakDhKeys() + "\n" +
				          "              </a>\n" +
				          "            </div>\n";
			}
			string logo = "";
			if (fP.Length > 0) {
				logo = "            <div class=\"logo\">\n" +
				       "              <a href=\"" + fV + "\">\n" +
				       "                " + GetSingleLineMode() + "\n" +
				       "              </a>\n" +
				       "            </div>\n";
			}
			return "<!DOCTYPE html>\n<html xmlns=\"http://www.w3.org/1999/xhtml\">\n<head>\n  <title>" + title + "</title>\n" +
			 "  <style>\n" +
			 "      body {\n" +
			 "        font: 16px \"Segoe UI\", \"Helvetica Neue\", Tahoma, Arial, Verdana, sans-serif;\n" +
			 "        color: #373f43;\n" +
			 "        margin: 0;\n" +
			 "        padding: 0;\n" +
			 "        width: 100%;\n" +
			 "        height: 100%;\n" +
			 "      }\n" +
			 "      img {\n" +
			 "        width: 100%;\n" +
			 "      }\n" +
			 "      #header_container {\n" +
			 "        height: 70px;\n" +
			 "        position: fixed;\n" +
			 "        top: 0;\n" +
			 "        border-bottom: solid 1px gainsboro;\n" +
			 "        background-color: #fff;\n" +
			 "        z-index: 900;\n" +
			 "      }\n" +
			 "      #main .container {\n" +
			 "        width: 100vw;\n" +
			 "        height: 100vh;\n" +
			 "        text-align: center;\n" +
			 "      }\n" +
			 "      .menu-row {\n" +
			 "        display: flex;\n" +
			 "        align-items: center;\n" +
			 "        justify-content: space-between;\n" +
			 "        flex-flow: wrap;\n" +
			 "        min-height: 70px;\n" +
			 "        padding: 0 15px;\n" +
			 "        position: relative;\n" +
			 "      }\n" +
			 "      .row *,\n" +
			 "      .row ::after,\n" +
			 "      .row ::before {\n" +
			 "        -webkit-box-sizing: border-box;\n" +
			 "        -moz-box-sizing: border-box;\n" +
			 "        box-sizing: border-box;\n" +
			 "      }\n" +
			 "      .section-menu {\n" +
			 "        width: 100%;\n" +
			 "      }\n" +
			 "      .section-menu .row,\n" +
			 "      #submenu_container .row {\n" +
			 "        margin: 0;\n" +
			 "      }\n" +
			 "      .menu-logo-column {\n" +
			 "        width: 20% \\9;\n" +
			 "      }\n" +
			 "      a {\n" +
			 "        color: #177cb8;\n" +
			 "        text-decoration: none;\n" +
			 "      }\n" +
			 "      #footer {\n" +
			 "        position: absolute;\n" +
			 "        bottom: 0;\n" +
			 "        width: 100%;\n" +
			 "        height: 2.5rem;\n" +
			 "      }\n" +
			 "      .fixed-footer {\n" +
			 "        width: 100%;\n" +
			 "        position: fixed;\n" +
			 "        bottom: 0;\n" +
			 "        border-top: solid 1px #f1f1f1;\n" +
			 "        padding: 1em 0;\n" +
			 "      }\n" +
			 "      .result {\n" +
			 "        width: calc(100% - 40px);\n" +
			 "        max-width: 500px;\n" +
			 "        left: 0;\n" +
			 "        right: 0;\n" +
			 "        margin-left: auto;\n" +
			 "        margin-right: auto;\n" +
			 "        position: absolute;\n" +
			 "        top: calc(50% - 50px);\n" +
			 "        -ms-transform: translateY(-50%);\n" +
			 "        transform: translateY(-50%);\n" +
			 "        padding: 20px;\n" +
			 "      }\n" +
			 "      @media screen and (max-width: 901px) {\n" +
			 "        .result {\n" +
			 "          top: 50%;\n" +
			 "        }\n" +
			 "      }\n" +
			 "      .result-container {\n" +
			 "        width: 100%;\n" +
			 "        height: 100%;\n" +
			 "        border-radius: 5px;\n" +
			 "        border: 1px #cecece solid;\n" +
			 "      }\n" +
			 "      .result-header {\n" +
			 "        padding: 15px 30px;\n" +
			 "        border-bottom: 1px #cecece solid;\n" +
			 "        text-align: center;\n" +
			 "        font-weight: bolder;\n" +
			 "      }\n" +
			 "      .result-body {\n" +
			 "        padding: 50px 30px 30px;\n" +
			 "      }\n" +
			 "      .product-icon {\n" +
			 "        width: 150px;\n" +
			 "        height: auto;\n" +
			 "        margin: 30px auto 60px;\n" +
			 "      }\n" +
			 "      .result-body p {\n" +
			 "        font-size: 15px;\n" +
			 "        text-align: center;\n" +
			 "        margin: 0 0 5px 0;\n" +
			 "      }\n" +
			 "      .result-legal {\n" +
			 "        padding: 10px;\n" +
			 "        font-size: 13px;\n" +
			 "      }\n" +
			 "      .result-legal .left {\n" +
			 "        float: left;\n" +
			 "      }\n" +
			 "      .result-legal .left .logo {\n" +
			 "        width: 120px;\n" +
			 "        display: block;\n" +
			 "      }\n" +
			 "      .result-legal .left .logo > svg {\n" +
			 "        width: 100%;\n" +
			 "      }\n" +
			 "      .result-legal .right {\n" +
			 "        text-align: right;\n" +
			 "      }\n" +
			 "      .result-legal .right a {\n" +
			 "        color: #aeaeae;\n" +
			 "        margin: 0 5px;\n" +
			 "      }\n" +
			 "    </style>\n" +
			 "</head>\n" +
			 "<body>\n" +
			 "  <div id=\"main\">\n" +
			 "    <div class=\"container\">\n" +
			 "      <div class=\"result\">\n" +
			 "        <div class=\"result-container\">\n" +
			 "          <div class=\"result-header\">" + title + "</div>\n" +
			 "          <div class=\"result-body\">\n" +
			 product +
			 "            <div class=\"result-text\">\n" +
			 "              <p>" + message + "</p>\n" +
			 "            </div>\n" +
			 "          </div>\n" +
			 "        </div>\n" +
			 "        <div class=\"result-legal\">\n" +
			 "          <div class=\"left\">\n" +
			 logo +
			 "          </div>\n" +
			 "          <div class=\"right\">\n" +
			 license +
			 help +
			 "          </div>\n" +
			 "        </div>\n" +
			 "      </div>\n" +
			 "    </div>\n" +
			 "  </div>\n" +
			 "</body>\n" +
			 "</html>";
		}

		/// <summary>
		/// Serves one redirect to the embedded server. Called off MasterThread, it queues the
		/// request in bue and blocks; otherwise it parses the query into bua, applies the
		/// grant-specific params and sends the success, failure or 404 page.
		/// </summary>
		internal void HandleWebRequest(string loc, string life) {
			if (MasterThread != null && !(SystemHelper.CurrentThread() == MasterThread)) {
				bue.H(loc, life);
				WaitForWebRequest();
			} else {
				string p = life;
				string ql = "";
				int idx = life.IndexOf("?", StringComparison.Ordinal);
				if (idx > 0) {
					p = DataUtil.vv(life, 0, idx);
					ql = DataUtil.JJ(life, idx + 1);
				}
				bool accessToken = false;
				NameValueList queryParams = new NameValueList();
				this.Split(ql, "&", queryParams);
				bua.Clear();
				NameValueList param = new NameValueList();
				for (int i = 0; i < queryParams.H(); i++) {
					param.G();
					this.Split(queryParams.S(i), "=", param);
					// Only pairs that split into exactly a name and a value are kept; values are
					// decoded with DataUtil.Y.
					if (param.H() != 2) continue;
					param.q(1, DataUtil.Y(param.S(1)));
					bua.Add(new ResponseParam(param.S(0), param.S(1), false));
				}
				// With no state configured any reply is accepted; a mismatch skips the loops
				// below, so accessToken stays false and the failure page is sent.
				bool stateMatches = IsEmpty(this.buq) || this.buq.Equals(GetParam("state"));
				if (this.bup == 4) {
					for (int i = 0; stateMatches && i < this.bua.Count; i++) {
						string n = ((ResponseParam)(bua[i])).H().ToLower(CultureInfo.InvariantCulture);
						string v = ((ResponseParam)(bua[i])).G();
						if (n.Equals("tenant")) {
							this.fg = v;
						} else if (n.Equals("admin_consent")) {
							// For admin consent, the success page is shown only when admin_consent
							// is "true".
							accessToken = DataUtil.Jk(v, "true");
							this.bvg = accessToken;
						} else if (n.Equals("error")) {
							this.fw = v;
						} else if (n.Equals("error_description")) {
							this.fd = v;
						}
					}
				}
				else if (IsGrantType(1)) { // implicit
					// Implicit tokens sit in the URL fragment, which browsers never send. The
					// first hit therefore gets a page whose script resends the fragment as a query
					// to the resolver path. It returns early, so the server keeps waiting.
					if (!p.Equals("/nsoftwareURLFragmentResolver")) {
						string redirectBody = "<!DOCTYPE html>\n" +
							"<html lang=\"en\">\n" +
							"    <HEAD>\n" +
							"      <script>\n          window.onload = function(e) {\n" +
							"              var url = window.location.href\n" +
							"              var pos = url.indexOf('#')\n" +
							"              var para = url.substring(pos + 1)\n" +
							"              var getUrl = '" + (this.n.IsProxyEnabled() ? "https://" : "http://") + this.n.GetLocalHost() + ":" + this.n.GetLocalPort().ToString() + "/nsoftwareURLFragmentResolver?' + para\n" +
							"              var http = new(this.XMLHttpRequest || ActiveXObject)('MSXML2.XMLHTTP.3.0');\n" +
							"              http.open('GET', getUrl, true);\n" +
							"              http.send(null);\n          }\n" +
							"      </script>\n" +
							"    </HEAD>\n" +
							"    <body><h3 style='color:green;margin:30px'>OAuth Get Authorization Successful!</h3></body>\n" +
							"</HTML>";
						string data = "HTTP/1.1 200 OK\r\nContent-Length: " + redirectBody.Length + "\r\nContent-Type: text/html\r\n";
						data += "\r\n" + redirectBody;
						this.n.k(loc, DataUtil.hb(data));
						return;
					}

					// The resolver request is treated as the root path so it is not answered with
					// 404.
					p = "/";
					for (int i = 0; stateMatches && i < this.bua.Count; i++) {
						string n = ((ResponseParam)(bua[i])).H().ToLower(CultureInfo.InvariantCulture);
						string v = ((ResponseParam)(bua[i])).G();
						if (n.Equals("access_token")) {
							SetAccessToken(v);
							accessToken = true;
						} else if (n.Equals("refresh_token")) {
							SetAuthorizationString(v);
						} else if (n.Equals("token_type")) {
							SetTls13KeyShareGroups(v);
						} else if (n.Equals("expires_in")) {
							SetExpiresIn(v);
						} else if (n.Equals("code")) {
							SetAuthorizationCode(v);
						}
					}
				}
				else {
					for (int i = 0; stateMatches && i < this.bua.Count; i++) {
						// Only the first "code" param, matched case-insensitively, is taken.
						if (EqualsIgnoreCase(((ResponseParam)(bua[i])).H(), "code")) {
							btu = ((ResponseParam)(bua[i])).G();
							accessToken = true;
							break;
						}
					}
				}
				bool notFound = false;
				// Any other path, such as /favicon.ico, gets a 404 and leaves the server running
				// so the real callback can still arrive.
				if (p != null && !p.Equals("/")) {
					notFound = true;
				}
				if (buk.Length == 0) buk = BuildResponsePage(fA, fq);
				if (bul.Length == 0) bul = BuildResponsePage(fc, fu);

				var hdrs = new []{ "Content-Type: text/html\r\n" };
				var body = new[]{ accessToken ? buk : bul };
				if (notFound) {
					hdrs[0] = "HTTP/1.1 404 Not Found\r\nConnection: Close\r\n";
					body[0] = "Not Found";
				}
				string loggedQuery = "";
				for (int i = 0; i < this.bua.Count; i++) {
					// Only param names are logged; values are masked as ***.
					loggedQuery += (loggedQuery.Length > 0 ? "&" : "") + ((ResponseParam)(bua[i])).H() + "=***";
				}
				this.LogInfo("Redirecting to the embedded web server with the QueryString: " + loggedQuery);
				// The ReturnURL handler may replace headers and body. The header is then completed
				// with a status line, a final CRLF and a Content-Length if missing, so
				// "Content-Type: text/html\r\n" becomes a full 200 response.
				this.FireReturnURL(p, ql, hdrs, body);
				string hf = hdrs[0];
				if (!hf.StartsWith("HTTP/", StringComparison.Ordinal)) {
					hf = "HTTP/1.1 200 OK\r\n" + hf;
				}
				if (!hf.EndsWith("\r\n", StringComparison.Ordinal)) {
					hf += "\r\n";
				}
				if (hf.IndexOf("Content-Length", StringComparison.Ordinal) < 0) {
					hf += "Content-Length: " + body[0].Length + "\r\n";
				}
				hf += "\r\n" + body[0];

				this.n.k(loc, DataUtil.ho(hf));
				// close the connection to let the browser know we are done sending the response
				this.n.k(loc);
				// Stopping the server ends the wait loop in the browser flows.
				if (!notFound) {
					this.n.H(false);
					this.n.GetTls12Groups();
				}
			}
		}

		public void FireReturnURL(string Dg, string Dj, string[] Dx, string[] dj) {
			// Forwards to bts when a handler is attached; the arrays let the handler write back
			// replacement values.
			if (this.bts != null)
				this.bts.F(Dg, Dj, Dx, dj);
		}

		public void FireLaunchBrowser(string[] df, string[] dm) {
			if (this.bts != null)
				this.bts.F(df, dm);
		}

		public override void FireConnectResult(int Ct, string Cw) {
			if (this.bts != null)
				this.bts.T(Ct, Cw);
		}

		public override void FireStatus(string Cn, int Cw, string Cq, string Ct) {
			// Ct is not forwarded.
			if (this.bts != null)
				this.bts.F(Cn, Cw, Cq);
		}

		public override void RaiseRedirectCheck(string Cn, bool[] Cq) {
			if (this.bts != null)
				this.bts.O(Cn, Cq);
		}

		public override void FireDisconnect(int cd, string cP) {
			// The base handling runs before the event is forwarded.
			base.FireDisconnect(cd, cP);
			if (this.bts != null) {
				this.bts.H(cd, cP);
			}
		}

		public override void RaiseHeaderNotice(string CAk, string CAr) {
			if (this.bts != null) this.bts.s(CAk, CAr);
		}

		public override void RaiseCookieEvent(string CAx, string CAv, string CAp, string CAu, string CAw, bool CAy) {
			if (this.bts != null) this.bts.F(CAx, CAv, CAp, CAu, CAw, CAy);
		}

		public override void RaiseStartTransfer(int CD) {
			// Only transfers with direction 1 are forwarded; RaiseDataEvent and RaiseEndTransfer
			// filter the same way.
			if (CD == 1)
				if (this.bts != null) this.bts.T(CD);
		}

		public override void RaiseDataEvent(int CC, long CH, int CG, byte[]
			                            CI) {
			if (CC == 1)
				if (this.bts != null) this.bts.T(CC, CH, CG, CI);
		}

		public override void RaiseEndTransfer(int CC) {
			if (CC == 1)
				if (this.bts != null) this.bts.F(CC);
		}

		public override void FireError(int nj, string ni) {
			if (this.bts != null) this.bts.G(nj, ni);
		}

		public override void RaiseStatusLine(string CCB, int CCI, string CCL) {
			if (this.bts != null) this.bts.T(CCB, CCI, CCL);
		}

		public override void OnErrorDetail(int nj, string ni, string nk) {
			if (this.bts != null) {
				this.bts.H(nj, ni, nk);
			}
		}

		sealed partial class ErrorOutputCollector {
			/// <summary>
			/// Appends each non-empty stderr line plus a newline; LaunchBrowser throws when any
			/// text was collected.
			/// </summary>
			internal void OnErrorData(object obj, DataReceivedEventArgs dea)
			{ if(!string.IsNullOrEmpty(dea.Data)){ErrorText.Append(dea.Data + Environment.NewLine);} }
		}

	}
}

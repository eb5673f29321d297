using System;
using System.Collections.Generic;
using System.Net;

using Newtonsoft.Json;



namespace ManageLicense
{
    /// <summary>
    /// This client wraps the licence web service. Each call POSTs the key as JSON and adds the
    /// function key as the "code" query parameter.
    /// </summary>
    public class LicenseApiClient
    {
        private readonly string _baseUrl;
        private readonly string _functionKey;

        public LicenseApiClient(string baseUrl, string functionKey)
        {
            // Trimming the trailing slash stops the URL from getting a double slash when
            // "/api/..." is appended.
            _baseUrl = baseUrl.TrimEnd('/');
            _functionKey = functionKey;
            // This setting is process-wide and replaces the protocol list for every request the
            // process makes afterwards.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        }

        /// <summary>
        /// This returns null when the service answers 404. Every other failure is rethrown wrapped,
        /// with the message prefixed "GetLicense failed: ".
        /// </summary>
        public LicenseEntry GetLicense(string licenseKey)
        {
            try
            {
                string jsonRequest = JsonConvert.SerializeObject(new
                {
                    licenseKey
                });
                string url = $"{_baseUrl}/api/license/GetLicense?code={_functionKey}";

                using (WebClient webClient = new WebClient())
                {
                    webClient.Headers[HttpRequestHeader.ContentType] = "application/json";

                    try
                    {
                        string response = webClient.UploadString(url, jsonRequest);
                        // The response is expected to be a single entry with License, Signature
                        // and Current, in the same shape as one item of license.lic.
                        return JsonConvert.DeserializeObject<LicenseEntry>(response);
                    }
                    catch (WebException ex)
                    {
                        if (ex.Response is HttpWebResponse httpResponse)
                        {
                            if (httpResponse.StatusCode == HttpStatusCode.NotFound)
                            {
                                // This is expected when license is not found - return null instead of throwing
                                return null;
                            }

                            if (httpResponse.StatusCode == HttpStatusCode.BadRequest)
                            {
                                // This exception is caught by the outer handler and wrapped again,
                                // so callers see it nested inside the "GetLicense failed" message.
                                throw new Exception("License key is required");
                            }
                        }
                        throw; // Re-throw other web exceptions
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("GetLicense failed: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// A 404 is turned into a normal response with Success false and Message
        /// "LICENSE_NOT_FOUND". Callers must check Success, not only catch exceptions.
        /// </summary>
        public GetRenewalURLResponse GetRenewalURL(string licenseKey)
        {
            try
            {
                string jsonRequest = JsonConvert.SerializeObject(new
                {
                    licenseKey
                });
                string url = $"{_baseUrl}/api/license/GetRenewalURL?code={_functionKey}";

                using (WebClient webClient = new WebClient())
                {
                    webClient.Headers[HttpRequestHeader.ContentType] = "application/json";

                    try
                    {
                        string response = webClient.UploadString(url, jsonRequest);
                        return JsonConvert.DeserializeObject<GetRenewalURLResponse>(response);
                    }
                    catch (WebException ex)
                    {
                        if (ex.Response is HttpWebResponse httpResponse)
                        {
                            if (httpResponse.StatusCode == HttpStatusCode.NotFound)
                            {
                                // Return response with NOT_FOUND status when license not found
                                return new GetRenewalURLResponse
                                {
                                    Success = false,
                                    Message = "LICENSE_NOT_FOUND"
                                };
                            }

                            if (httpResponse.StatusCode == HttpStatusCode.BadRequest)
                            {
                                // This message reaches the caller wrapped, with the prefix
                                // "GetRenewalURL failed: ".
                                throw new Exception("License key is required");
                            }
                        }
                        throw; // Re-throw other web exceptions
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("GetRenewalURL failed: " + ex.Message, ex);
            }
        }

    }

    //Models//

    public class GetRenewalURLResponse
    {
        public bool Success { get; set; }
        public string Message { get; set; }
        public string RenewalURL { get; set; }
    }

    /// <summary>
    /// The constructor creates a list, but deserialization can still set Licenses to null when the
    /// JSON holds null. The loader checks for that case.
    /// </summary>
    public class LicenseFile
    {
        public List<LicenseEntry> Licenses { get; set; }

        public LicenseFile()
        {
            Licenses = new List<LicenseEntry>();
        }
    }

    /// <summary>
    /// Current holds the strings "yes" and "no". Comparisons with it are case-insensitive, and a
    /// fresh entry starts as "no".
    /// </summary>
    public class LicenseEntry
	{
		public License License { get; set; }         // License metadata
		public string Signature { get; set; } // Cryptographic signature (Base64 encoded)
		public string Current { get; set; }
		
		public LicenseEntry()
		{
			License = new License();
			Current = "no";
			Signature = string.Empty;
		}

	}

	/// <summary>
	/// Every property here is part of the signed payload. See ValidateSignature before changing the
	/// shape of this class.
	/// </summary>
	public class License
	{
		public string LicenseKey { get; set; }  // Unique key for the license
		public string LicensedTo { get; set; }  // Authorized organization or user
		public string LicenseCity { get; set; }  // Authorized city
		public string LicenseState { get; set; }  // Authorized state
		public string LicenseType { get; set; }  // People expecting team or individual
		public string LicenseStatus { get; set; } // ACTIVE, EXPIRED, INVALID or CORRUPT
		public int CustNumber { get; set; }  // Customer number associated with the license
		public string AvailableRules { get; set; }  // rules set expected : NFHS, USA, ETC
		/// <summary>
		/// All date fields are strings. The manager only accepts the exact form yyyy-MM-dd and
		/// treats any other value as absent.
		/// </summary>
		public string MaintEndDate { get; set; }  // End date for the license
		public string eJudgeStartDate { get; set; }  // Start date for the license to use ejudge service
		public string eJudgeEndDate { get; set; }  // End date for the license to use ejudge service
		public string ChampStartDate { get; set; }  // Start date for the license to use championship service
		public string ChampEndDate { get; set; }  // End date for the license to use championship service
		public string ContactName { get; set; }  // Contact added by admin
		public string ContactEmail { get; set; }  // Email added by admin
		public string CutoffDate { get; set; }  // If set and Champ/League fee is due this is the cuttof date to competition for app

		public License()
		{
			LicenseKey = string.Empty;
			LicensedTo = string.Empty;
			LicenseCity = string.Empty;
			LicenseState = string.Empty;
			LicenseType = string.Empty;
			LicenseStatus = string.Empty;
			AvailableRules = string.Empty;
			MaintEndDate = string.Empty;
			eJudgeStartDate = string.Empty;
			eJudgeEndDate = string.Empty;
			ChampStartDate = string.Empty;
			ChampEndDate = string.Empty;
			ContactName = string.Empty;
			ContactEmail = string.Empty;
            CutoffDate= string.Empty;
		}

	}

}

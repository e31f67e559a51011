using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// A class containing information about a user of the application.  
    /// </summary>
    /// <remarks>Users are not necessarily the same as domain logins.  User have UserRoles that link a user to Roles and your policy can
    /// be based on Users and/or Roles. </remarks>
    public class User
    {
        /// <summary>
        /// Caches the StripEmailDomainFromUserShortName app setting for the life of the process;
        /// null means it has not been read yet, so a config change needs a restart to take effect.
        /// </summary>
        private static bool? _stripEmailDomainFromShortName = null;

        /// <summary>
        /// The unique id of the user
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// The name of the user in the form of DOMAIN\UserName (or HOST\UserName for workgroup environments)
        /// </summary>
        public string Name { get; set; }

        public long? SectionId { get; set; }

        /// <summary>
        /// Recomputed from Name on every read, so it always tracks the current Name.
        /// </summary>
        public string ShortName => GetShortName(Name);

        public static string GetShortName(string name)
        {
            var shortName = name;
            try
            {
                // Only the segment right after the first backslash is kept; "A\B\C" gives "B".
                var slash = shortName.Split('\\');
                if (slash.Length > 1)
                {
                    shortName = slash[1];
                }

                // The setting is read once and cached; the check and assignment are not locked, so
                // concurrent first calls may each read the config, and they all store the same
                // result.
                if (_stripEmailDomainFromShortName == null)
                {
                    try
                    {
                        if (System.Configuration.ConfigurationManager.AppSettings["StripEmailDomainFromUserShortName"] != null)
                        {
                            // A value that is not "true" or "false" throws here, and the catch
                            // below treats it as false.
                            _stripEmailDomainFromShortName = System.Convert.ToBoolean(System.Configuration.ConfigurationManager.AppSettings["StripEmailDomainFromUserShortName"]);
                        }
                        else
                        {
                            _stripEmailDomainFromShortName = false;
                        }
                    }
                    catch
                    {
                        _stripEmailDomainFromShortName = false;
                    }
                }

                // Compared to true explicitly because the field is a nullable bool.
                if (_stripEmailDomainFromShortName == true)
                {
                    //strip off the email domain for the user
                    var email = shortName.Split('@');
                    if (email.Length > 1)
                    {
                        shortName = email[0];
                    }
                }
            }
            catch { }

            return shortName;
        }

        /// <summary>
        /// The ID of the instance configuration settings to use when the user runs the app.
        /// </summary>
        /// <remarks>Users share the InstanceId with all users with the same configuration. This allows one user to add a user and assign what role the new user will have.
        /// Only Instance Administrators can change the instance id.  By default all new users are specified with an instance Id = 0.  Instance Administrators
        /// can set the instanceid from the initial Instance ID to the Id of the instance they want the user to use.</remarks>
        public int InstanceId { get; set; }

        /// <summary>
        /// The date/time the user was added to the system.
        /// </summary>
        public DateTime DateCreated { get; set; }

        /// <summary>
        /// The date/time the user last logged in.
        /// </summary>
        public DateTime DateLastLogin { get; set; }

        /// <summary>
        /// Error message is set if there is an error validating the user information.
        /// </summary>
        public string ErrorMessage { get; private set; }

        /// <summary>
        /// ScannerAddress indicates what hardware scanner to use for the user.  It corresponds to keys in the IpCaptureBootstrap IPConvertor.config file.
        /// </summary>
        public string ScannerAddress { get; set; }

        /// <summary>
        /// If false user cannot access the ElroRia applicatin
        /// </summary>
        public bool? AllowAccess { get; set; }

        /// <summary>
        /// If false, the user is not assigned to Standard role.
        /// </summary>
        public bool? IsStandard { get; set; }

        /// <summary>
        /// If false, the user is not an assigned to a Supervisor role.
        /// </summary>
        public bool? IsSupervisor { get; set; }

        /// <summary>
        /// Null, if the user is assigned an admin role.  Otherwise null is convert to false.
        /// </summary>
        public bool? IsAdmin { get; set; }

        /// <summary>
        /// Null, if the user is assigned an read-only role.  Otherwise null is convert to false.
        /// </summary>
        public bool? IsReadOnly { get; set; }

        public bool? IsBatchApprover { get; set; }

        /// <summary>
        /// The id of the cashletter format to use when creating a cashletter file.
        /// </summary>
        public int? CashLetterFormatId { get; set; }

        /// <summary>
        /// Specifies whether the user can see all sections, no sections or selected sections.
        /// </summary>
        public SectionAccess? SectionAccess { get; set; }

        /// <summary>
        /// An xml string representing the filters applied to batches.
        /// </summary>
        public string BatchFilters { get; set; }
        
        /// <summary>
        /// An xml string representing the filters applied to batches on the Browse screen.
        /// </summary>
        public string BrowseBatchFilters { get; set; }
        
        /// <summary>
        /// A comma, space or semicolon delimited wgroup with the active directory groups the user is explicitly assigned to.
        /// </summary>
        public string AdditionalGroups { get; set; }

        /// <summary>
        /// A list of Active Directory group names the user is assigned.
        /// </summary>
        public List<string> AdditionalGroupList
        {
            get
            {
                var list = new List<string>();
                try
                {
                    if (!String.IsNullOrEmpty(AdditionalGroups))
                    {
                        // Consecutive separators such as ", " produce empty entries, which are
                        // kept in the list.
                        list = new List<string>(AdditionalGroups.Split(',', ' ', ';'));            
                    }
                }
                catch(Exception ex)
                {
                    throw new Exception("Error parsing section groups " + AdditionalGroups, ex);
                }

                return list;
            }
        }


        /// <summary>
        /// Validate the parts of the user class that can be set either from Active Directory or from the
        /// optional xml settings file. If the xml file is used (SettingsXmlFile was specified in the application configuration file and 
        /// LoadFromXmlFileOnFirstUse is set to true) then only the isvalid needs to be set. This method should not be used for any other 
        /// validation.
        /// </summary>
        /// <returns></returns>
        public bool IsValid()
        {
            // New users (Id of zero or less) need a name and an instance; an existing user with a
            // positive Id always passes.
            if (Id <= 0 && String.IsNullOrWhiteSpace(Name))
            {
                ErrorMessage = "User name must be specified.";
                return false;
            }

            if (Id <= 0 && InstanceId <= 0)
            {
                ErrorMessage = "User configuration settings must be specified.";
                return false;
            }

            return true;

        }

        public List<long> SectionIds { get; set; }

        public BatchFilter BatchFilterObject
        {
            get
            {
                // A malformed or unreadable filter string yields null rather than an exception; an
                // empty string also yields null.
                try
                {
                    return DeserializeBatchFilter(BatchFilters);
                }
                catch
                {
                    return null;
                }
            }
            // Assigning null throws, because SerializeBatchFilter calls GetType on the filter, and
            // the failure is wrapped as "Unable to serialize".
            set => BatchFilters = SerializeBatchFilter(value);
        }

        public BatchFilter BrowseBatchFilterObject
        {
            get
            {
                try
                {
                    return DeserializeBatchFilter(BrowseBatchFilters);
                }
                catch
                {
                    return null;
                }
            }
            set => BrowseBatchFilters = SerializeBatchFilter(value);
        }

        #region Xml Filter Serialization

        /// <summary>
        /// Return an xml string for a user's batch filter
        /// </summary>
        /// <param name="filter"></param>
        /// <returns></returns>
        private string SerializeBatchFilter(BatchFilter filter)
        {
            string str = "";
            
            try
            {
                // The serializer is built from the runtime type, so a subclass of BatchFilter is
                // written with its own fields.
                XmlSerializer xs = new XmlSerializer(filter.GetType());

                using (StringWriter stringWriter = new StringWriter())
                {
                    xs.Serialize(stringWriter, filter);
                    str = stringWriter.ToString();
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to serialize the batch filter", ex);
            }

            return str;
        }

        /// <summary>
        /// Convert an xml string into an BatchFilter object.
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        private BatchFilter DeserializeBatchFilter(string text)
        {
            BatchFilter result = new BatchFilter();

            try
            {
                // Checked inside the try, so empty input returns null instead of a default
                // BatchFilter.
                if (String.IsNullOrWhiteSpace(text))
                {
                    return null;
                }

                XmlSerializer xs = new XmlSerializer(result.GetType());
                using (StringReader stringReader = new StringReader(text))
                {
                    result = (BatchFilter)xs.Deserialize(stringReader);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to deserialize the batch filter", ex);
            }

            return result;
        }

        #endregion

    } //class
} //namespace

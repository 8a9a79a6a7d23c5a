/*
 * Describes one schema upgrade step from a pre-update to a post-update version, and supplies the
 * SQL batches to run and an optional finalizer to run after them. The instance is built in one of
 * two ways. One way takes the script text and an optional finalizer object, and splits the text
 * into batches at construction. The other way, using prefixes or XML, finds the script as an
 * embedded resource and the finalizer by reflection, but only when they are requested. Both
 * getters use the stored values over the prefix lookups. Equality and hashing use only the two
 * versions, so two updates with the same versions and different scripts compare equal.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml.Serialization;

namespace SELVEREN.Common.Data.Schema {
    [Serializable()]
    [XmlRoot(ElementName = "SchemaUpdate", Namespace = "http://schemas.vendor.example/schemaupdate", IsNullable = false)]
    public class SchemaUpdate {
        private const string SchemaFileExtension = ".txt";
        private string _schemaPrefix;
        private string _schemaUpdaterPrefix;
        /// <summary>
        /// Set only by the script-taking constructors; once non-null, GetSchema returns this same
        /// list and never reads a resource.
        /// </summary>
        private IList<string> _schema;
        private IPostSchemaUpdateFinalizer _finalizer;

        /// <summary>
        /// For reading an update list from XML, which sets the versions and prefixes below.
        /// </summary>
        public SchemaUpdate() {
        }

        public SchemaUpdate(SchemaVersion preUpdateVersion, SchemaVersion postUpdateVersion, string schemaPrefix, string schemaUpdaterPrefix) {
            _schemaPrefix = schemaPrefix;
            _schemaUpdaterPrefix = schemaUpdaterPrefix;
            PreUpdateVersion = preUpdateVersion;
            PostUpdateVersion = postUpdateVersion;
        }

        public SchemaUpdate(SchemaVersion preUpdateVersion, SchemaVersion postUpdateVersion, string schema, IPostSchemaUpdateFinalizer finalizer) {
            if (schema == null) {
                throw new ArgumentNullException("schema");
            }
            PreUpdateVersion = preUpdateVersion;
            PostUpdateVersion = postUpdateVersion;
            // Splits on each line that holds only "GO" (case-sensitive), the batch separator lines.
            _schema = Regex.Split(schema, @"^\s*GO\s*$", RegexOptions.Compiled | RegexOptions.Multiline);
            _finalizer = finalizer;
        }


        /// <summary>
        /// The cast makes null bind to the finalizer overload rather than the prefix overload,
        /// whose fourth parameter is a string; a bare null would be ambiguous.
        /// </summary>
        public SchemaUpdate(SchemaVersion preUpdateVersion, SchemaVersion postUpdateVersion, string schema) : this(preUpdateVersion, postUpdateVersion, schema, (IPostSchemaUpdateFinalizer)null) {
        }

        /// <summary>
        /// Start of the resource names of this update's SQL script in this assembly.
        /// </summary>
        public string SchemaPrefix {
            get { return _schemaPrefix; }
            set { _schemaPrefix = value; }
        }

        /// <summary>
        /// Namespace of the update's finalizer class (Update&lt;major&gt;_&lt;minor&gt;).
        /// </summary>
        public string SchemaUpdaterPrefix {
            get { return _schemaUpdaterPrefix; }
            set { _schemaUpdaterPrefix = value; }
        }

        public SchemaVersion PostUpdateVersion { get; set; }

        public SchemaVersion PreUpdateVersion { get; set; }

        /// <summary>
        /// object.Equals handles null on either side before calling the virtual Equals, so
        /// comparing two nulls gives true and never throws.
        /// </summary>
        public static bool operator ==(SchemaUpdate left, SchemaUpdate right) {
            return object.Equals(left, right);
        }

        public static bool operator !=(SchemaUpdate left, SchemaUpdate right) {
            return !object.Equals(left, right);
        }

        public override bool Equals(object obj) {
            if (object.ReferenceEquals(null, obj)) return false;
            if (object.ReferenceEquals(this, obj)) return true;
            // An exact type match is required, so a subclass instance never equals a SchemaUpdate
            // even with the same versions.
            if (obj.GetType() != typeof (SchemaUpdate)) return false;
            return Equals((SchemaUpdate) obj);
        }

        public override int GetHashCode() {
            unchecked {
                // Mixes the same two fields that Equals compares, with null counted as 0, so equal
                // updates always hash alike; for example, hashes 5 and 7 give (5*397)^7.
                int result = (PreUpdateVersion != null ? PreUpdateVersion.GetHashCode() : 0);
                result = (result*397) ^ (PostUpdateVersion != null ? PostUpdateVersion.GetHashCode() : 0);
                return result;
            }
        }

        public bool Equals(SchemaUpdate other) {
            if (object.ReferenceEquals(null, other)) return false;
            if (object.ReferenceEquals(this, other)) return true;
            return object.Equals(other.PreUpdateVersion, PreUpdateVersion) && object.Equals(other.PostUpdateVersion, PostUpdateVersion);
        }

        ///<exception cref="InvalidOperationException"></exception>
        public IPostSchemaUpdateFinalizer GetPostSchemaUpdateFinalizer() {
            // Null here tells the caller there is no finalizer step, rather than that a lookup
            // failed.
            if (_finalizer == null && string.IsNullOrEmpty(_schemaUpdaterPrefix)) {
                return null;
            }

            if (_finalizer != null) {
                return _finalizer;
            }

            // Looks for a type such as "<prefix>.Update2_1" for version 2.1, in this assembly and
            // then in the loaded assemblies (the database classes that own the finalizers).
            string updaterTypeName = _schemaUpdaterPrefix + ".Update" + PostUpdateVersion.Major + "_" + PostUpdateVersion.Minor;
            var t = Type.GetType(updaterTypeName) ?? AppDomain.CurrentDomain.GetAssemblies()
                .Select(assembly => assembly.GetType(updaterTypeName)).FirstOrDefault(type => type != null);
            if (t != null) {
                // CreateInstance needs a public parameterless constructor; a type that does not
                // implement the interface yields null from the as-cast rather than an exception.
                return Activator.CreateInstance(t) as IPostSchemaUpdateFinalizer;
            }
            throw new InvalidOperationException("Could not find the post schema update finalizer.");
        }

        ///<exception cref="InvalidOperationException"></exception>
        public IList<string> GetSchema() {
            // Without a stored script or a prefix there is no way to locate one, so this throws
            // instead of returning an empty list.
            if (_schema == null && string.IsNullOrEmpty(_schemaPrefix)) {
                throw new InvalidOperationException("The schema cannot be found.");
            }

            if (_schema != null) {
                return _schema;
            }

            // The name is the prefix, then ".M", the version's one-field text, ".V", its two-field
            // text and ".txt". The resource must be embedded in the assembly that holds this
            // class, because GetExecutingAssembly is searched, not the caller's assembly.
            string schemaResourcePath = _schemaPrefix + ".M" + PostUpdateVersion.ToString(1) + ".V" + PostUpdateVersion.ToString(2) + SchemaFileExtension;
            using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(schemaResourcePath))
            {
                if (stream == null) {
                    throw new InvalidOperationException("The schema was not found at the specified resource path.");
                }
                using (var reader = new StreamReader(stream)) {
                    string schema = reader.ReadToEnd();
                    // Nothing is cached, so each call rereads and resplits the resource. A script
                    // that ends with a GO line leaves a trailing whitespace-only batch, which
                    // callers may need to skip.
                    string[] batches = Regex.Split(schema, @"^\s*GO\s*$", RegexOptions.Compiled | RegexOptions.Multiline);
                    return batches.ToList();
                }
            }
        }
    }
}

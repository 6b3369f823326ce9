/*
 * A serializable record describing one audio or subtitle track, with data-contract members and a
 * ToString that builds a display label.
 */
using System;
using System.Runtime.Serialization;

namespace TalvoMex.I264Player.Silverlight.InteropContracts
{
    [DataContract]
    public class TrackInfo
    {
        private int _trackId;

        [DataMember]
        public int TrackId
        {
            get { return _trackId; }
            set { _trackId = value; }
        }

        private string _name;

        [DataMember]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }
        
        private string _language;
        [DataMember]
        public string Language
        {
            get { return _language; }
            set { _language = value; }
        }
        
        private TrackType _type;

        [DataMember]
        public TrackType Type
        {
            get { return _type; }
            set { _type = value; }
        }

        private string _languageDisplayName;

        [DataMember]
        public string LanguageDisplayName
        {
            get { return _languageDisplayName; }
            set { _languageDisplayName = value; }
        }

        /// <summary>
        /// Builds the label from whichever of Name and LanguageDisplayName are non-empty. With both
        /// it gives "Name (LanguageDisplayName)", for example "Main (English)". With only one, it
        /// gives that one. With neither, it falls back to type and id, for example "Subtitle 3".
        /// </summary>
        public override string ToString()
        {
            if (string.IsNullOrEmpty(Name) && string.IsNullOrEmpty(LanguageDisplayName))
            {
                return string.Format("{0} {1}", Type.ToString(), TrackId);
            }

            if (string.IsNullOrEmpty(Name))
            {
                return LanguageDisplayName;
            }

            if (string.IsNullOrEmpty(LanguageDisplayName))
            {
                return Name;
            }

            return string.Format("{0} ({1})", Name, LanguageDisplayName);
        }

        /// <summary>
        /// Leaves every field at its default, so ToString on a fresh instance gives "Audio 0".
        /// </summary>
        public TrackInfo()
        {
        }

        public TrackInfo(int id, TrackType type, string name, string language)
        {
            this._trackId = id;
            this._type = type;
            this._name = name;
            this._language = language;
            // LanguageDisplayName starts out as the raw language value, so ToString shows that
            // value until it is replaced.
            this._languageDisplayName = language;
        }
    }
}

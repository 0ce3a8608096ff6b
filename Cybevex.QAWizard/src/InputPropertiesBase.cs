/*
 * Gives typed access to input values by id, on top of global-setting lookup. Derived classes
 * supply the raw values, the business unit and the exception messages through abstract members.
 * Get methods wrap the matching Try method and throw InvalidCastException when it returns false.
 * Overloads that take a globalSettingsId fall back to the global setting when the input is not
 * found.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Cybevex.QAWizard
{
    [Serializable]
    public abstract class InputPropertiesBase : GlobalSettingPropertiesBase
    {
        #region Public

        public T GetInputValue<T>(Guid id, T fallbackValue)
        {
            T value;
            bool isInputFound;
            if (TryGetInputValueInternal(id, fallbackValue, out value, out isInputFound))
            {
                return value;
            }

            throw CreateInvalidCastException(id);
        }

        public IDictionary<string, T> GetInputKeyValues<T>(Guid id)
        {
            IDictionary<string, T> value;
            if (TryGetInputKeyValues(id, out value))
            {
                return value;
            }

            throw CreateInvalidCastException(id);
        }

        public bool TryGetInputValue<T>(Guid id, T fallbackValue, out T value)
        {
            bool isInputFound;
            return TryGetInputValueInternal(id, fallbackValue, out value, out isInputFound);
        }

        /// <summary>
        /// Null, empty or "{NULL}" entries become the raw string when T is string and default(T)
        /// otherwise. Pipe-joined entries are split into separate items. For int, ["1|2", "{NULL}",
        /// "3"] gives [1, 2, 0, 3]. Any failed conversion returns false with an empty list.
        /// </summary>
        public bool TryGetInputValueList<T>(Guid id, out IList<T> valueList)
        {
            var list = new List<T>();
            foreach (string v in GetInputValues(id))
            {
                // check if the value is NULL
                if (!String.IsNullOrEmpty(v) && v != "{NULL}")
                {
                    T value;
                    // if pipes exist (i.e. they have selected multiple values e.g. answer
                    //                 tag on a multiple choice question) they need to be
                    //                 split
                    if (v != null && v.IndexOf('|') > -1)
                    {
                        // Splitting "1||2" yields an empty piece. For int that piece fails to
                        // convert; for string it is kept as "".
                        foreach (string sv in v.Split('|'))
                        {
                            if (!TryConvertValue(sv, out value))
                            {
                                valueList = new List<T>();
                                return false;
                            }
                            list.Add(value);
                        }
                    }
                    else
                    {
                        // not null and doesn't have pipes
                        if (!TryConvertValue(v, out value))
                        {
                            valueList = new List<T>();
                            return false;
                        }
                        list.Add(value);
                    }
                }
                else if (typeof(T) == typeof(string))
                {
                    // inputValues == "null" or inputValues == "" and typeof(T) == typeof(string)
                    list.Add((T)(object)v);
                }
                else
                {
                    // inputValues == "null" or inputValues == "" && !(typeof(T) == typeof(string))
                    list.Add(default(T));
                }
            }
            valueList = list;
            return true;
        }

        /// <summary>
        /// Keys are compared ignoring case. A failed conversion returns false with an empty
        /// dictionary, but a duplicate key throws ArgumentException. "Key" and "key" count as
        /// duplicates.
        /// </summary>
        public bool TryGetInputKeyValues<T>(Guid id, out IDictionary<string, T> valueList)
        {
            var dictionary = new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);
            foreach (KeyValuePair<string, string> v in GetInputKeyValues(id))
            {
                T value;
                // Conversion is checked before the duplicate test, so a bad value on a repeated
                // key returns false rather than throwing.
                if (!TryConvertValue(v.Value, out value))
                {
                    valueList = new Dictionary<string, T>();
                    return false;
                }
                if (dictionary.ContainsKey(v.Key))
                {
                    throw CreateDuplicateKeyException(id);
                }
                dictionary.Add(v.Key, value);
            }
            valueList = dictionary;
            return true;
        }

        /// <summary>
        /// The global setting is read only when the input is absent; an input that is present but
        /// will not convert still throws.
        /// </summary>
        public T GetInputValue<T>(Guid id, Guid globalSettingsId, T fallbackValue)
        {
            T value;
            bool isInputFound;
            if (TryGetInputValueInternal(id, fallbackValue, out value, out isInputFound))
            {
                if (!isInputFound)
                {
                    return GetGlobalSettingsValue(GetBusinessUnitGuid(), globalSettingsId, fallbackValue);
                }

                return value;
            }

            throw CreateInvalidCastException(id);
        }

        public IList<T> GetInputValueList<T>(Guid id)
        {
            IList<T> value;
            if (TryGetInputValueList(id, out value))
            {
                return value;
            }

            throw CreateInvalidCastException(id);
        }

        public bool TryGetInputValue<T>(Guid id, T fallbackValue, CultureInfo culture, out T value)
        {
            bool isInputFound;
            return TryGetInputValueInternal(id, fallbackValue, culture, out value, out isInputFound);
        }

        /// <summary>
        /// When the input is found, its value stands. Otherwise the global-setting lookup decides
        /// both the result and value, overwriting what the input lookup produced.
        /// </summary>
        public bool TryGetInputValue<T>(Guid id, Guid globalSettingsId, T fallbackValue, CultureInfo culture, out T value)
        {
            bool isInputFound;
            if (TryGetInputValueInternal(id, fallbackValue, culture, out value, out isInputFound))
            {
                return (isInputFound || TryGetGlobalSettingsValue(GetBusinessUnitGuid(), globalSettingsId, fallbackValue, out value));
            }
            return false;
        }

        public T GetInputValue<T>(Guid id, T fallbackValue, CultureInfo culture)
        {
            T value;
            bool isInputFound;
            if (TryGetInputValueInternal(id, fallbackValue, culture, out value, out isInputFound))
            {
                return value;
            }

            throw CreateInvalidCastException(id);
        }

        public T GetInputValue<T>(Guid id, Guid globalSettingsId, T fallbackValue, CultureInfo culture)
        {
            T value;
            bool isInputFound;
            if (TryGetInputValueInternal(id, fallbackValue, culture, out value, out isInputFound))
            {
                if (!isInputFound)
                {
                    return GetGlobalSettingsValue(GetBusinessUnitGuid(), globalSettingsId, fallbackValue);
                }

                return value;
            }

            throw CreateInvalidCastException(id);
        }

        #endregion

        #region Protected members
        /// <summary>
        /// Callers treat a false return as a conversion failure and found == false as the cue to
        /// consult global settings.
        /// </summary>
        protected abstract bool TryGetInputValueInternal<T>(Guid id, T fallbackValue, out T value, out bool found);

        protected abstract bool TryGetInputValueInternal<T>(Guid id, T fallbackValue, CultureInfo culture, out T value, out bool found);

        protected abstract Guid GetBusinessUnitGuid();

        protected abstract IEnumerable<string> GetInputValues(Guid id);

        protected abstract IEnumerable<KeyValuePair<string, string>> GetInputKeyValues(Guid id);

        /// <summary>
        /// Supplies the text of the InvalidCastException built below.
        /// </summary>
        protected abstract string GetConvertExceptionMessage(Guid id);

        /// <summary>
        /// Supplies the text of the ArgumentException thrown for duplicate keys.
        /// </summary>
        protected abstract string GetDuplicateKeyExceptionMessage(Guid id);

        #endregion

        #region Private members
        /// <summary>
        /// Data["id"] carries the input id so handlers can tell which input failed.
        /// </summary>
        private Exception CreateInvalidCastException(Guid id)
        {
            var exception = new InvalidCastException(GetConvertExceptionMessage(id));
            exception.Data.Add("id", id);
            return exception;
        }

        private Exception CreateDuplicateKeyException(Guid id)
        {
            var exception = new ArgumentException(GetDuplicateKeyExceptionMessage(id));
            exception.Data.Add("id", id);
            return exception;
        }

        #endregion
    }
}

/*
 * Declares a keyed collection of registration values with typed getters; IPACSPlugin receives it
 * when registering a cardholder and when adding or removing access rights. Each getter comes in
 * two forms, one taking only the key and one taking a fallback default; how a missing key or a
 * failed conversion is handled is left to each implementation.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Evsator.Application.Framework
{
    public interface IRegistration
    {

        int Count { get; }
        ICollection<String> Keys { get; }

        /// <summary>
        /// Gives the raw object; the typed getters below return the value under a key as a number,
        /// date, byte array, image, string or enum.
        /// </summary>
        object Get(String key);
        object Get(String key, object defaultValue);
        bool GetBool(String key);
        bool GetBool(String key, bool defaultValue);
        byte GetByte(String key);
        byte GetByte(String key, byte defaultValue);
        byte[] GetByteArray(String key);
        byte[] GetByteArray(String key, byte[] defaultValue);
        DateTime GetDateTime(String key);
        DateTime GetDateTime(String key, DateTime defaultValue);
        decimal GetDecimal(String key);
        decimal GetDecimal(String key, decimal defaultValue);
        double GetDouble(String key);
        double GetDouble(String key, double defaultValue);
        /// <summary>
        /// E has no constraint here, so the interface itself does not restrict it to enum types.
        /// </summary>
        E GetEnum<E>(String key);
        E GetEnum<E>(String key, E defaultValue);
        float GetFloat(String key);
        float GetFloat(String key, float defaultValue);
        Image GetImage(String key);
        Image GetImage(String key, Image defaultValue);
        short GetInt16(String key);
        short GetInt16(String key, short defaultValue);
        int GetInt32(String key);
        int GetInt32(String key, int defaultValue);
        long GetInt64(String key);
        long GetInt64(String key, long defaultValue);
        sbyte GetSByte(String key);
        sbyte GetSByte(String key, sbyte defaultValue);
        string GetString(String key);
        string GetString(String key, string defaultValue);
        ushort GetUInt16(String key);
        ushort GetUInt16(String key, ushort defaultValue);
        uint GetUInt32(String key);
        uint GetUInt32(String key, uint defaultValue);
        ulong GetUInt64(String key);
        ulong GetUInt64(String key, ulong defaultValue);
    }
}

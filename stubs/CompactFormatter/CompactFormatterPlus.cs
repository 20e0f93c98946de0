// Stand-in for the CompactFormatter library (not served on NuGet): a reflection-based binary serializer of object graphs.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.Text;
using CompactFormatter.Attributes;

namespace CompactFormatter
{
    /// <summary>
    /// Writes an object graph as binary: primitives, strings, enums, DateTime, arrays and, for any other
    /// class or struct (marked [Serializable] or not), its instance fields, public and private, except
    /// those marked [NotSerialized] or [NonSerialized] and delegates. [Serializable] types that implement
    /// ISerializable (Dictionary, Hashtable, exceptions, ...) go through GetObjectData and their
    /// deserialization constructor. Shared references and cycles are kept.
    /// </summary>
    public class CompactFormatterPlus
    {
        private const byte Null = 0, Primitive = 1, Str = 2, Reference = 3, Array = 4, Fields = 5, Serializable = 6, TypeValue = 7, Enum = 8;

        private static readonly StreamingContext Context = new StreamingContext(StreamingContextStates.All);

        public void Serialize(Stream stream, object graph)
        {
            using (var writer = new BinaryWriter(stream, Encoding.UTF8, true))
            {
                new Writer(writer).WriteValue(graph);
            }
        }

        public object Deserialize(Stream stream)
        {
            using (var reader = new BinaryReader(stream, Encoding.UTF8, true))
            {
                var r = new Reader(reader);
                object result = r.ReadValue();
                r.Complete();
                return result;
            }
        }

        private static IEnumerable<FieldInfo> SerializedFields(Type type)
        {
            for (Type t = type; t != null && t != typeof(object); t = t.BaseType)
            {
                foreach (FieldInfo f in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    if (f.IsNotSerialized || f.IsDefined(typeof(NotSerializedAttribute), false) || typeof(Delegate).IsAssignableFrom(f.FieldType))
                        continue;
                    yield return f;
                }
            }
        }

        private static Dictionary<string, FieldInfo> FieldsByName(Type type, bool withDeclaringType)
        {
            var fields = new Dictionary<string, FieldInfo>();
            foreach (FieldInfo f in SerializedFields(type))
            {
                string name = withDeclaringType ? f.DeclaringType.Name + "." + f.Name : f.Name;
                if (!fields.ContainsKey(name)) fields.Add(name, f);
            }
            return fields;
        }

        private static bool UsesISerializable(Type type)
        {
            return type.IsSerializable && typeof(ISerializable).IsAssignableFrom(type) && !type.IsValueType;
        }

        private sealed class Writer
        {
            private readonly BinaryWriter _w;
            private readonly Dictionary<object, int> _objects = new Dictionary<object, int>(new IdentityComparer());
            private readonly Dictionary<Type, int> _types = new Dictionary<Type, int>();

            public Writer(BinaryWriter w) { _w = w; }

            public void WriteValue(object value)
            {
                if (value == null) { _w.Write(Null); return; }
                Type type = value.GetType();
                if (type.IsEnum)
                {
                    _w.Write(Enum);
                    WriteType(type);
                    WritePrimitive(Convert.ChangeType(value, System.Enum.GetUnderlyingType(type)));
                    return;
                }
                if (type.IsPrimitive || value is decimal || value is DateTime || value is TimeSpan || value is Guid)
                {
                    _w.Write(Primitive);
                    WritePrimitive(value);
                    return;
                }
                if (value is string s) { _w.Write(Str); _w.Write(s); return; }
                if (value is Type t) { _w.Write(TypeValue); WriteType(t); return; }

                if (!type.IsValueType)
                {
                    if (_objects.TryGetValue(value, out int id)) { _w.Write(Reference); _w.Write(id); return; }
                    _objects.Add(value, _objects.Count);
                }

                if (value is System.Array array)
                {
                    _w.Write(Array);
                    WriteType(type);
                    for (int d = 0; d < array.Rank; d++) _w.Write(array.GetLength(d));
                    if (value is byte[] bytes) { _w.Write(bytes); return; }
                    foreach (object item in array) WriteValue(item);
                    return;
                }

                if (UsesISerializable(type))
                {
                    var info = new SerializationInfo(type, new FormatterConverter());
                    ((ISerializable)value).GetObjectData(info, Context);
                    _w.Write(Serializable);
                    WriteType(info.ObjectType);
                    _w.Write(info.MemberCount);
                    foreach (SerializationEntry entry in info)
                    {
                        _w.Write(entry.Name);
                        WriteValue(entry.Value);
                    }
                    return;
                }

                _w.Write(Fields);
                WriteType(type);
                var fields = SerializedFields(type).ToList();
                _w.Write(fields.Count);
                foreach (FieldInfo f in fields)
                {
                    _w.Write(f.DeclaringType.Name + "." + f.Name);
                    WriteValue(f.GetValue(value));
                }
            }

            private void WritePrimitive(object value)
            {
                var code = Type.GetTypeCode(value.GetType());
                if (value is IntPtr p) { _w.Write((byte)200); _w.Write(p.ToInt64()); return; }
                if (value is UIntPtr up) { _w.Write((byte)201); _w.Write(up.ToUInt64()); return; }
                if (value is TimeSpan ts) { _w.Write((byte)202); _w.Write(ts.Ticks); return; }
                if (value is Guid g) { _w.Write((byte)203); _w.Write(g.ToByteArray()); return; }
                _w.Write((byte)code);
                switch (code)
                {
                    case TypeCode.Boolean: _w.Write((bool)value); break;
                    case TypeCode.Char: _w.Write((ushort)(char)value); break;
                    case TypeCode.SByte: _w.Write((sbyte)value); break;
                    case TypeCode.Byte: _w.Write((byte)value); break;
                    case TypeCode.Int16: _w.Write((short)value); break;
                    case TypeCode.UInt16: _w.Write((ushort)value); break;
                    case TypeCode.Int32: _w.Write((int)value); break;
                    case TypeCode.UInt32: _w.Write((uint)value); break;
                    case TypeCode.Int64: _w.Write((long)value); break;
                    case TypeCode.UInt64: _w.Write((ulong)value); break;
                    case TypeCode.Single: _w.Write((float)value); break;
                    case TypeCode.Double: _w.Write((double)value); break;
                    case TypeCode.Decimal: _w.Write((decimal)value); break;
                    case TypeCode.DateTime: _w.Write(((DateTime)value).ToBinary()); break;
                    default: throw new SerializationException("Unsupported primitive " + value.GetType());
                }
            }

            private void WriteType(Type type)
            {
                if (_types.TryGetValue(type, out int index)) { _w.Write(index); return; }
                _w.Write(-1);
                if (type.IsArray)
                {
                    _w.Write((byte)1);
                    WriteType(type.GetElementType());
                    _w.Write(type.GetArrayRank());
                }
                else if (type.IsGenericType && !type.IsGenericTypeDefinition)
                {
                    _w.Write((byte)2);
                    WriteType(type.GetGenericTypeDefinition());
                    Type[] args = type.GetGenericArguments();
                    _w.Write(args.Length);
                    foreach (Type arg in args) WriteType(arg);
                }
                else
                {
                    _w.Write((byte)0);
                    _w.Write(type.Assembly.GetName().Name);
                    _w.Write(type.FullName);
                }
                _types.Add(type, _types.Count);
            }
        }

        private sealed class Reader
        {
            private readonly BinaryReader _r;
            private readonly List<object> _objects = new List<object>();
            private readonly List<Type> _types = new List<Type>();
            private readonly List<IDeserializationCallback> _callbacks = new List<IDeserializationCallback>();

            public Reader(BinaryReader r) { _r = r; }

            public void Complete()
            {
                for (int i = _callbacks.Count - 1; i >= 0; i--) _callbacks[i].OnDeserialization(null);
            }

            public object ReadValue()
            {
                byte tag = _r.ReadByte();
                switch (tag)
                {
                    case Null: return null;
                    case Primitive: return ReadPrimitive();
                    case Str: return _r.ReadString();
                    case TypeValue: return ReadType();
                    case Enum:
                        {
                            Type type = ReadType();
                            return System.Enum.ToObject(type, ReadPrimitive());
                        }
                    case Reference: return _objects[_r.ReadInt32()];
                    case Array: return ReadArray();
                    case Fields: return ReadFields();
                    case Serializable: return ReadSerializable();
                    default: throw new SerializationException("Unknown tag " + tag + " in the serialized data.");
                }
            }

            private object ReadArray()
            {
                Type type = ReadType();
                int rank = type.GetArrayRank();
                var lengths = new int[rank];
                for (int d = 0; d < rank; d++) lengths[d] = _r.ReadInt32();
                if (type == typeof(byte[]))
                {
                    byte[] bytes = _r.ReadBytes(lengths[0]);
                    if (bytes.Length != lengths[0]) throw new SerializationException("The serialized data ends early.");
                    _objects.Add(bytes);
                    return bytes;
                }
                System.Array array = System.Array.CreateInstance(type.GetElementType(), lengths);
                _objects.Add(array);
                var index = new int[rank];
                for (int n = 0; n < array.Length; n++)
                {
                    int rest = n;
                    for (int d = rank - 1; d >= 0; d--) { index[d] = rest % lengths[d]; rest /= lengths[d]; }
                    array.SetValue(ReadValue(), index);
                }
                return array;
            }

            private object ReadFields()
            {
                Type type = ReadType();
                // A class's parameterless constructor runs first, so fields kept out of the
                // stream ([NotSerialized]) get their initial values; others are created bare.
                object obj = !type.IsValueType && type.GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, Type.EmptyTypes, null) != null
                    ? Activator.CreateInstance(type, true)
                    : FormatterServices.GetUninitializedObject(type);
                if (!type.IsValueType) _objects.Add(obj);
                var fields = FieldsByName(type, true);
                int count = _r.ReadInt32();
                for (int i = 0; i < count; i++)
                {
                    string name = _r.ReadString();
                    object value = ReadValue();
                    if (fields.TryGetValue(name, out FieldInfo field)) field.SetValue(obj, value);
                }
                if (obj is IDeserializationCallback callback) _callbacks.Add(callback);
                return obj;
            }

            private object ReadSerializable()
            {
                Type type = ReadType();
                object obj = FormatterServices.GetUninitializedObject(type);
                int slot = _objects.Count;
                _objects.Add(obj);
                var info = new SerializationInfo(type, new FormatterConverter());
                int count = _r.ReadInt32();
                for (int i = 0; i < count; i++)
                {
                    string name = _r.ReadString();
                    object value = ReadValue();
                    info.AddValue(name, value, value == null ? typeof(object) : value.GetType());
                }
                ConstructorInfo ctor = type.GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null,
                    new[] { typeof(SerializationInfo), typeof(StreamingContext) }, null);
                if (ctor != null)
                {
                    ctor.Invoke(obj, new object[] { info, Context });
                }
                else
                {
                    // GetObjectData named another type (SetType) that takes the values as its fields.
                    var fields = FieldsByName(type, false);
                    foreach (SerializationEntry entry in info)
                    {
                        if (!fields.TryGetValue(entry.Name, out FieldInfo field))
                            throw new SerializationException(type + " has no deserialization constructor nor field " + entry.Name + ".");
                        field.SetValue(obj, entry.Value);
                    }
                }
                if (obj is IObjectReference reference)
                {
                    obj = reference.GetRealObject(Context);
                    _objects[slot] = obj;
                }
                if (obj is IDeserializationCallback callback) _callbacks.Add(callback);
                return obj;
            }

            private object ReadPrimitive()
            {
                byte code = _r.ReadByte();
                switch (code)
                {
                    case 200: return new IntPtr(_r.ReadInt64());
                    case 201: return new UIntPtr(_r.ReadUInt64());
                    case 202: return new TimeSpan(_r.ReadInt64());
                    case 203: return new Guid(_r.ReadBytes(16));
                }
                switch ((TypeCode)code)
                {
                    case TypeCode.Boolean: return _r.ReadBoolean();
                    case TypeCode.Char: return (char)_r.ReadUInt16();
                    case TypeCode.SByte: return _r.ReadSByte();
                    case TypeCode.Byte: return _r.ReadByte();
                    case TypeCode.Int16: return _r.ReadInt16();
                    case TypeCode.UInt16: return _r.ReadUInt16();
                    case TypeCode.Int32: return _r.ReadInt32();
                    case TypeCode.UInt32: return _r.ReadUInt32();
                    case TypeCode.Int64: return _r.ReadInt64();
                    case TypeCode.UInt64: return _r.ReadUInt64();
                    case TypeCode.Single: return _r.ReadSingle();
                    case TypeCode.Double: return _r.ReadDouble();
                    case TypeCode.Decimal: return _r.ReadDecimal();
                    case TypeCode.DateTime: return DateTime.FromBinary(_r.ReadInt64());
                    default: throw new SerializationException("Unknown primitive code " + code + " in the serialized data.");
                }
            }

            private Type ReadType()
            {
                int index = _r.ReadInt32();
                if (index >= 0) return _types[index];
                Type type;
                switch (_r.ReadByte())
                {
                    case 1:
                        {
                            Type element = ReadType();
                            int rank = _r.ReadInt32();
                            type = rank == 1 ? element.MakeArrayType() : element.MakeArrayType(rank);
                            break;
                        }
                    case 2:
                        {
                            Type definition = ReadType();
                            var args = new Type[_r.ReadInt32()];
                            for (int i = 0; i < args.Length; i++) args[i] = ReadType();
                            type = definition.MakeGenericType(args);
                            break;
                        }
                    default:
                        type = FindType(_r.ReadString(), _r.ReadString());
                        break;
                }
                _types.Add(type);
                return type;
            }

            private static Type FindType(string assemblyName, string fullName)
            {
                foreach (Assembly asm in AppDomain.CurrentDomain.GetAssemblies())
                {
                    if (asm.GetName().Name == assemblyName)
                    {
                        Type found = asm.GetType(fullName);
                        if (found != null) return found;
                    }
                }
                Type type = Assembly.Load(assemblyName).GetType(fullName);
                if (type == null) throw new SerializationException("Type " + fullName + " not found in " + assemblyName + ".");
                return type;
            }
        }

        private sealed class IdentityComparer : IEqualityComparer<object>
        {
            bool IEqualityComparer<object>.Equals(object x, object y) { return ReferenceEquals(x, y); }
            public int GetHashCode(object obj) { return RuntimeHelpers.GetHashCode(obj); }
        }
    }
}

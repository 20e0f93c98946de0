/*
 * Plain user record implementing IUser, with a copy constructor that duplicates another IUser. The
 * copy takes every property and gives each fingerprint its own new byte array, so later changes to
 * the source's arrays do not reach the copy.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace Evsator.Application.Framework
{
  [Obfuscation]
  public class User : IUser
  {
    protected string _userId;
    protected string _password;
    protected string _name;
    protected string _description;
    protected UserRole _role;
    protected bool _isSso;
    protected ICollection<byte[]> _fingerprints;
    protected bool _addedOnClient;
    /// <summary>
    /// Both checks default to true for new users and when copying from null.
    /// </summary>
    protected bool _pivcheck = true;
    protected bool _omnicheck = true;
    protected DateTime _lastModified;

    public User()
    {
    }

    public User(IUser other)
    {
      // A null source leaves every field at its default.
      if (other == null)
        return;

      AddedOnClient = other.AddedOnClient;
      Description = other.Description;
      IsSso = other.IsSso;
      LastModified = other.LastModified;
      Name = other.Name;
      OMNICheck = other.OMNICheck;
      PIVCheck = other.PIVCheck;
      Password = other.Password;
      Role = other.Role;
      UserId = other.UserId;

      // A null fingerprint collection stays null here rather than becoming an empty list.
      if (other.Fingerprints != null)
      {
        Fingerprints = new List<byte[]>();
        foreach (var fingerprint in other.Fingerprints)
        {
          // Writing into a fresh MemoryStream and reading ToArray yields a separate array with the
          // same bytes.
          using (var ms = new System.IO.MemoryStream())
          {
            ms.Write(fingerprint, 0, fingerprint.Length);
            Fingerprints.Add(ms.ToArray());
          }
        }
      }
    }

    public string UserId
    {
      get { return _userId; }
      set { _userId = value; }
    }

    public string Password
    {
      get { return _password; }
      set { _password = value; }
    }

    public string Name
    {
      get { return _name; }
      set { _name = value; }
    }

    public string Description
    {
      get { return _description; }
      set { _description = value; }
    }

    public UserRole Role
    {
      get { return _role; }
      set { _role = value; }
    }

    public bool IsSso
    {
      get { return _isSso; }
      set { _isSso = value; }
    }

    public ICollection<byte[]> Fingerprints
    {
      get { return _fingerprints; }
      // The setter keeps the caller's collection itself; only the copy constructor duplicates it.
      set { _fingerprints = value; }
    }

    public bool PIVCheck
    {
      get { return _pivcheck; }
      set { _pivcheck = value; }
    }

    public bool OMNICheck
    {
      get { return _omnicheck; }
      set { _omnicheck = value; }
    }

    public bool AddedOnClient
    {
      get { return _addedOnClient; }
      set { _addedOnClient = value; }
    }

    public DateTime LastModified
    {
      get { return _lastModified; }
      set { _lastModified = value; }
    }
  }
}

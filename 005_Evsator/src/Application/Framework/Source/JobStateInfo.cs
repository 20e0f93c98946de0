/*
 * Views one background job's state inside a PacsServiceState, prefixing every key with the job
 * name, so "DataImport" reads "DataImportIsRunning". It holds no values of its own.
 */
using System;

namespace Evsator.Application.Framework.Source
{
  public class JobStateInfo
  {
    private readonly PacsServiceState pss;
    private readonly String name;

    public bool IsRunning {
      get { return pss.GetBool(name + "IsRunning"); }
      // Setting IsRunning either way resets both counters to 0.
      set {
        pss[name + "IsRunning"] = value;
        CurrentCount = 0;
        MaximumCount = 0;
      }
    }

    public int CurrentCount {
      get { return pss.GetInt(name + "CurrentCount"); }
      set { pss[name + "CurrentCount"] = value; }
    }

    public int MaximumCount {
      get { return pss.GetInt(name + "MaximumCount"); }
      set { pss[name + "MaximumCount"] = value; }
    }

    public DateTime NextRunTime {
      get { return pss.GetDateTime(name + "NextRun"); }
      set { pss[name + "NextRun"] = value; }
    }

    public JobStateInfo(PacsServiceState pss, String name) {
      this.pss = pss;
      this.name = name;
    }
  }
}

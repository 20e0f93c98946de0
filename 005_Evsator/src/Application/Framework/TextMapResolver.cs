/*
 * Resolves placeholder keys by exact lookup in a dictionary supplied by the caller.
 */
using System.Collections.Generic;

namespace Evsator.Application.Framework {
  public class TextMapResolver : ITextResolver {
    Dictionary<string, string> _map;

    public TextMapResolver(Dictionary<string, string> map) {
      _map = map;
    }

    public string Resolve(string targetText) {
      string value;
      // A missing key or a null value throws ResolverException; an empty string is returned as is.
      if (!_map.TryGetValue(targetText, out value) || value == null) {
        throw new ResolverException("Provided text cannot be mapped.", GetType().ToString(), targetText);
      }                                     
      return value;
    }
  }
}

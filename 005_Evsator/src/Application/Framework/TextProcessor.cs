/*
 * Expands $(key) placeholders in text by passing each key to an ITextResolver and inserting its
 * result. Replace does the scan. ReplaceNow and ReplaceString wrap it for one-off calls, and
 * GetMap runs a replacement only to collect which keys resolved to what. Resolvers are called in
 * the order the placeholders appear.
 */
using System;
using System.Text;
using System.Collections.Generic;

namespace Evsator.Application.Framework {
  public class TextProcessor : ITextProcessor {
    private class SimpleResolver : ITextResolver {
      private string _target;
      private string _replacement;

      public SimpleResolver(string target, string replacement) {
        _target = target;
        _replacement = replacement;
      }

      public string Resolve(string targetText) {
        // An unmatched key comes back bare, so ReplaceString("$(a) $(b)", "a", "x") yields "x b"
        // without the $( ) around b.
        return (targetText == _target) ? _replacement : targetText;
      }
    }

    private class InternalMapResolver : ITextResolver {
      private Dictionary<string, string > _map;
      private ITextResolver _resolver;

      public InternalMapResolver(ITextResolver resolver) {
        _map = new Dictionary<string, string>();
        _resolver = resolver;
      }

      public string Resolve(string targetText) {
        var result = _resolver.Resolve(targetText);
        // Null or empty results are returned but not recorded, and a repeated key keeps its latest
        // result.
        if (!String.IsNullOrEmpty(result)) { 
          _map[targetText] = result;
        }
        return result;
      }

      public Dictionary<string, string> Map { get { return _map; } }
    }

    public static string ReplaceNow(string inputText, ITextResolver resolver) {
      var proc = new TextProcessor();
      return proc.Replace(inputText, resolver);
    }

    public static string ReplaceString(string inputText, string findString, string replaceString) {
      var simpleResolver = new SimpleResolver(findString, replaceString);
      return ReplaceNow(inputText, simpleResolver);
    }

    public static Dictionary<string, string> GetMap(string inputText, ITextResolver resolver) {
      var mapResolver = new InternalMapResolver(resolver);
      ReplaceNow(inputText, mapResolver);
      return mapResolver.Map;
    }

    public string Replace(string inputText, ITextResolver resolver) {
      StringBuilder output = new StringBuilder();
      int len = inputText.Length;

      for (int i = 0; i < len; i++) {
        bool valid = inputText[i] == '$' && i + 1 < len;

        if (valid) {          
          ++i;
          // A $ not followed by ( is copied together with the next character, which is consumed,
          // so "$$(x)" stays literal; a trailing "$(" is copied as well.
          valid = inputText[i] == '(' && i + 1 < len;

          if (valid) {            
            StringBuilder b = new StringBuilder();
            bool complete = false, newLine = false, cr = false;
            ++i;

            // The key ends at the first ), or is cut off by a line break or the end of the text.
            for (; i < len && !(complete || newLine || cr); ++i) {
              complete = (inputText[i] == ')');
              newLine = inputText[i] == '\n';
              cr = inputText[i] == '\r';

              if (complete || newLine || cr) {
                break;
              }
              b.Append(inputText[i]);
            }
            
            var replacementKey = b.ToString();

            if (complete) {
              var replacementValue = resolver.Resolve(replacementKey);
              output.Append(replacementValue);
            } else {
              // An unterminated placeholder is written back literally along with the break
              // character that stopped it, and the outer loop then resumes after that character.
              output.Append("$(");
              output.Append(replacementKey);              
              if (cr) {
                output.Append('\r');
              }
              if (newLine) {
                output.Append('\n');
              }
            }
          } else {
            output.Append('$');
            output.Append(inputText[i]);
          }
        } else {
          output.Append(inputText[i]);
        }
      }

      return output.ToString();
    }
  }
}

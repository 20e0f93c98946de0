using System;
using System.IO;
using System.Reflection;

namespace Evsator.Application.Framework {
	/// <summary>
	///	Static access to the application framework and the application's paths and attributes.
	/// </summary>
	public static class AppFramework {
		private static ApplicationFramework _framework;
		private static Assembly _mainAssembly;


	    /// <summary>
	    ///		Initializes a new instance of the Application Framework class.
	    ///		Application Framework may only be instantiated once.  Subsequent calls
	    ///		will return a reference to the existing instance.
	    /// </summary>
	    public static IApplicationFramework Init() {
	        return _framework ?? (_framework = new ApplicationFramework());
	    }

        public static IApplicationFramework Init(bool initCrypto) {
            return _framework ?? (_framework = new ApplicationFramework(initCrypto));
        }

		/// <summary>
		///	Gets the directory where the application executable resides.
		/// </summary>
		public static string ApplicationDirectory {
			get {
			    return Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);
			}
		}

		/// <summary>
		///	Gets the configuration directory.
		/// </summary>
		public static string ConfigurationDirectory {
			get { return Path.Combine(ApplicationDirectory, "config"); }
		}

		/// <summary>
		///	Gets the configuration file name.
		/// </summary>
		public static string ConfigurationPath {
			get { return Path.Combine(ConfigurationDirectory, "settings.bin"); }
		}

		/// <summary>
		///	Gets the reports directory.
		/// </summary>
		public static string ReportsDirectory {
			get { return Path.Combine(ApplicationDirectory, "reports"); }
		}
		
		/// <summary>
		///	Gets the templates folder.
		/// </summary>
		/// <value>The templates folder.</value>
		public static string TemplatesDirectory {
			get { return Path.Combine(ApplicationDirectory, "templates"); }
		}

		private static string _keysFolder;

		/// <summary>
		///	Gets the keys folder.
		/// </summary>
		/// <value>The keys folder.</value>
		public static string KeysFolder {
			get {
				if (_keysFolder == null) {
					_keysFolder = Settings.Default.GetString("keyspath");
					if (_keysFolder == "") {
						string keysFile = Path.Combine(ApplicationDirectory, "keyspath.txt");
						if (File.Exists(keysFile)) {
							using (var reader = File.OpenText(keysFile)) {
								_keysFolder = reader.ReadLine();
							}
							Settings.Default["keyspath"] = _keysFolder;
						} else {
							_keysFolder = Path.Combine(ApplicationDirectory, "keys");
						}
					}
				}

				return _keysFolder;
			}
		}

		/// <summary>
		///	Gets the main key file name.
		/// </summary>
		/// <value>The main key file name.</value>
		/// <seealso cref="ApplicationFramework.Cryptographer"/>
		public static string MainKeyFile {
			get { return Path.Combine(KeysFolder, "main.key"); }
		}

		private static string _configFileName = "pivcheck.bin";

		/// <summary>
		///	Gets or sets the configuration file name.
		/// </summary>
		/// <remarks>
		///	Defaults to pivcheck.bin.
		/// </remarks>
		public static string ConfigurationFileName {
			get { return _configFileName; }
			set { _configFileName = value; }
		}

		private enum AppClasses {
			Unknown,
			PIVCheck,
			OMNICheck
		};

		private static AppClasses _appClass = AppClasses.Unknown;



		/// <summary>
		///	Gets the company name.
		/// </summary>
		/// <value>The company name.</value>
		public static string ApplicationCompany {
			get {
				return ((AssemblyCompanyAttribute)
				        Attribute.GetCustomAttribute(Assembly.GetCallingAssembly(), typeof (AssemblyCompanyAttribute))).Company;
			}
		}

		/// <summary>
		///	Gets the application title.
		/// </summary>
		/// <value>The application title.</value>
		public static string ApplicationTitle {
			get {
				return ((AssemblyTitleAttribute) Attribute.GetCustomAttribute(MainAssembly, typeof (AssemblyTitleAttribute))).Title;
			}
		}

		/// <summary>
		///	Gets the application product.
		/// </summary>
		/// <value>The application product.</value>
		public static string ApplicationProduct {
			get {
				return ((AssemblyProductAttribute) Attribute.GetCustomAttribute(MainAssembly, typeof (AssemblyProductAttribute))).Product;
			}
		}

		/// <summary>
		///	Gets the application version string.
		/// </summary>
		/// <value>The application version string.</value>
		public static string ApplicationVersion {
			get { return MainAssembly.GetName().Version.ToString(); }
		}

		/// <summary>
		///	Gets the application copyright string.
		/// </summary>
		/// <value>The application copyright string.</value>
		public static string ApplicationCopyright {
			get {
				return ((AssemblyCopyrightAttribute)
				        Attribute.GetCustomAttribute(Assembly.GetCallingAssembly(), typeof (AssemblyCopyrightAttribute))).Copyright;
			}
		}

		/// <summary>
		///	Determines whether the application is the PACS service.
		/// </summary>
		public static bool IsPacsService {
			get { return File.Exists(Path.Combine(ApplicationDirectory, "PACS Service.exe")); }
		}

		/// <summary>
		///	Determines whether the application is the mobile (OMNICheck) edition.
		/// </summary>
		public static bool IsOmniCheck {
			get {
				if (_appClass == AppClasses.Unknown) {
					_appClass = MainAssembly.GetName().Name.ToLower().IndexOf("mobile") < 0
					            	? AppClasses.PIVCheck
					            	: AppClasses.OMNICheck;
				}

				return _appClass == AppClasses.OMNICheck;
			}
		}

		/// <summary>
		///	Gets the plaform utilities/functions for this environment.
		/// </summary>
		/// <value>The platform utils.</value>
		public static IInternalPlatform Platform {
			get { return Init().Platform; }
		}

		public static Assembly MainAssembly {
			get {
				if (_mainAssembly == null) {
					var fileNames = Directory.GetFiles(ApplicationDirectory, "*.exe");
					foreach (string fileName in fileNames) {
						string lCase = (Path.GetFileNameWithoutExtension(fileName) ?? "").ToLower();
						if (lCase.IndexOf("mobile") >= 0 ||
						    lCase.IndexOf("workstation") >= 0 ||
						    lCase.IndexOf("service") >= 0) {
							try {
								_mainAssembly = Assembly.LoadFrom(fileName);
							}
							catch (SystemException) {
								continue;
							}

							break;
						}
					}

					if (_mainAssembly == null) {
						_mainAssembly = Assembly.GetExecutingAssembly();
					}
				}

				return _mainAssembly;
			}
		}

		public static string OnlineHelpPath
		{
			get { return Path.Combine(ApplicationDirectory, IsPacsService ? "doc\\PACS_Service_Help.chm" : "doc\\Workstation_Help.chm"); }
		}
	}
}

namespace TorriBex.Data
{
    /// <summary>
    /// Represents all available device time zones
    /// </summary>
    public class DeviceTimezones
    {
        /// <summary> Dateline Standard Time [Dateline Standard Time(Dateline Standard Time)]</summary>
        public const string Timezone1 = "Dateline Standard Time";

        /// <summary> Samoa Standard Time [Samoa Standard Time(Samoa)]</summary>
        public const string Timezone2 = "Samoa Standard Time";

        /// <summary> GMT-11 [(GMT-11:00) Coordinated Universal Time-11]</summary>
        public const string Timezone3 = "GMT-11";

        /// <summary> Hawaiian Standard Time [Hawaiian Standard Time(Hawaii)]</summary>
        public const string Timezone4 = "Hawaiian Standard Time";

        /// <summary> Alaskan Standard Time [Alaskan Standard Time(Alaska)]</summary>
        public const string Timezone5 = "Alaskan Standard Time";

        /// <summary> Pacific Standard Time [Pacific Standard Time(US and Canada) Tijuana]</summary>
        public const string Timezone6 = "Pacific Standard Time";

        /// <summary> Pacific Standard Time (Mexico) [Pacific Standard Time (Mexico)(Baja California)]</summary>
        public const string Timezone7 = "Pacific Standard Time (Mexico)";

        /// <summary> Mountain Standard Time [Mountain Standard Time(US and Canada)]</summary>
        public const string Timezone8 = "Mountain Standard Time";

        /// <summary> US Mountain Standard Time [US Mountain Standard Time(Arizona)]</summary>
        public const string Timezone9 = "US Mountain Standard Time";

        /// <summary> Mountain Standard Time (Mexico) [Mountain Standard Time (Mexico)(La Paz Mazatlan)]</summary>
        public const string Timezone10 = "Mountain Standard Time (Mexico)";

        /// <summary> Central Standard Time [Central Standard Time(US and Canada)(Chicago)]</summary>
        public const string Timezone11 = "Central Standard Time";

        /// <summary> Canada Central Standard Time [Canada Central Standard Time(Saskatchewan Saskatchewan)]</summary>
        public const string Timezone12 = "Canada Central Standard Time";

        /// <summary> Central America Standard Time [Central America Standard Time(Central America Central America)]</summary>
        public const string Timezone13 = "Central America Standard Time";

        /// <summary> Central Standard Time (Mexico) [Central Standard Time (Mexico)(Guadalajara Mexico City Monterrey)]</summary>
        public const string Timezone14 = "Central Standard Time (Mexico)";

        /// <summary> Eastern Standard Time [Eastern Standard Time(US and Canada)(New York)]</summary>
        public const string Timezone15 = "Eastern Standard Time";

        /// <summary> US Eastern Standard Time [US Eastern Standard Time(Indiana East Indiana)]</summary>
        public const string Timezone16 = "US Eastern Standard Time";

        /// <summary> SA Pacific Standard Time [SA Pacific Standard Time(Colombia Bogota, Lima)]</summary>
        public const string Timezone17 = "SA Pacific Standard Time";

        /// <summary> Venezuela Standard Time [Venezuela Standard Time(Venezuela)]</summary>
        public const string Timezone18 = "Venezuela Standard Time";

        /// <summary> Atlantic Standard Time [Atlantic Standard Time(Atlantic Time)(Canada)]</summary>
        public const string Timezone19 = "Atlantic Standard Time";

        /// <summary> SA Western Standard Time [SA Western Standard Time(Bolivia La Paz)]</summary>
        public const string Timezone20 = "SA Western Standard Time";

        /// <summary> Pacific SA Standard Time [Pacific SA Standard Time(Chile)]</summary>
        public const string Timezone21 = "Pacific SA Standard Time";

        /// <summary> Central Brazilian Standard Time [Central Brazilian Standard Time(Cuiaba)]</summary>
        public const string Timezone22 = "Central Brazilian Standard Time";

        /// <summary> Paraguay Standard Time [Paraguay Standard Time(Asuncion)]</summary>
        public const string Timezone23 = "Paraguay Standard Time";

        /// <summary> Newfoundland Standard Time [Newfoundland Standard Time(Newfoundland and Labrador)]</summary>
        public const string Timezone24 = "Newfoundland Standard Time";

        /// <summary> E. South America Standard Time [E. South America Standard Time(Brasilia)]</summary>
        public const string Timezone25 = "E. South America Standard Time";

        /// <summary> SA Eastern Standard Time [SA Eastern Standard Time(Buenos Aires Georgetown)]</summary>
        public const string Timezone26 = "SA Eastern Standard Time";

        /// <summary> Greenland Standard Time [Greenland Standard Time(Greenland)]</summary>
        public const string Timezone27 = "Greenland Standard Time";

        /// <summary> Argentina Standard Time [Argentina Standard Time(Buenos Aires)]</summary>
        public const string Timezone28 = "Argentina Standard Time";

        /// <summary> Montevideo Standard Time [Montevideo Standard Time(Montevideo)]</summary>
        public const string Timezone29 = "Montevideo Standard Time";

        /// <summary> Mid-Atlantic Standard Time [Mid-Atlantic Standard Time(Mid-Atlantic Coordinated Universal Time-02)]</summary>
        public const string Timezone30 = "Mid-Atlantic Standard Time";

        /// <summary> Mid-Atlantic Standard Time [Mid-Atlantic Standard Time(Mid-Atlantic)]</summary>
        public const string Timezone31 = "Mid-Atlantic Standard Time";

        /// <summary> Azores Standard Time [Azores Standard Time(Azores)]</summary>
        public const string Timezone32 = "Azores Standard Time";

        /// <summary> GMT-02 [(GMT-02:00) Coordinated Universal Time-02]</summary>
        public const string Timezone33 = "GMT-02";

        /// <summary> GMT Standard Time [GMT Standard Time(Dublin Edinburgh Lisbon London)]</summary>
        public const string Timezone34 = "GMT Standard Time";

        /// <summary> Greenwich Standard Time [Greenwich Standard Time(Monrovia Reykjavik)]</summary>
        public const string Timezone35 = "Greenwich Standard Time";

        /// <summary> Morocco Standard Time [Morocco Standard Time(Casablanca)]</summary>
        public const string Timezone36 = "Morocco Standard Time";

        /// <summary> Coordinated Universal Time [Coordinated Universal Time(Coordinated Universal Time)]</summary>
        public const string Timezone37 = "Coordinated Universal Time";

        /// <summary> Central Europe Standard Time [Central Europe Standard Time(Budapest)]</summary>
        public const string Timezone38 = "Central Europe Standard Time";

        /// <summary> Central European Standard Time [Central European Standard Time(Warsaw)]</summary>
        public const string Timezone39 = "Central European Standard Time";

        /// <summary> Romance Standard Time [Romance Standard Time(Paris Madrid)]</summary>
        public const string Timezone40 = "Romance Standard Time";

        /// <summary> W. Europe Standard Time [W. Europe Standard Time(Amsterdam Berlin Bern Rome Stockholm Vienna)]</summary>
        public const string Timezone41 = "W. Europe Standard Time";

        /// <summary> W. Central Africa Standard Time [W. Central Africa Standard Time(West Central Africa)]</summary>
        public const string Timezone42 = "W. Central Africa Standard Time";

        /// <summary> Namibia Standard Time [Namibia Standard Time(Windhoek)]</summary>
        public const string Timezone43 = "Namibia Standard Time";

        /// <summary> E. Europe Standard Time [E. Europe Standard Time(Minsk)]</summary>
        public const string Timezone44 = "E. Europe Standard Time";

        /// <summary> Egypt Standard Time [Egypt Standard Time(Cairo)]</summary>
        public const string Timezone45 = "Egypt Standard Time";

        /// <summary> FLE Standard Time [FLE Standard Time(Helsinki Kyiv Riga Sofia Tallinn Vilnius)]</summary>
        public const string Timezone46 = "FLE Standard Time";

        /// <summary> GTB Standard Time [GTB Standard Time(Athens Bucharest Istanbul)]</summary>
        public const string Timezone47 = "GTB Standard Time";

        /// <summary> South Africa Standard Time [South Africa Standard Time(Harare Pretoria)]</summary>
        public const string Timezone48 = "South Africa Standard Time";

        /// <summary> Jerusalem Standard Time [Jerusalem Standard Time(Israel)]</summary>
        public const string Timezone49 = "Jerusalem Standard Time";

        /// <summary> Jordan Standard Time [Jordan Standard Time(Amman)]</summary>
        public const string Timezone50 = "Jordan Standard Time";

        /// <summary> Middle East Standard Time [Middle East Standard Time(Beirut)]</summary>
        public const string Timezone51 = "Middle East Standard Time";

        /// <summary> Middle East Standard Time [Middle East Standard Time(Beirut)]</summary>
        public const string Timezone52 = "Middle East Standard Time";

        /// <summary> Russian Standard Time [Russian Standard Time(Moscow St. Petersburg Volgograd)]</summary>
        public const string Timezone53 = "Russian Standard Time";

        /// <summary> Arab Standard Time [Arab Standard Time(Kuwait Riyadh)]</summary>
        public const string Timezone54 = "Arab Standard Time";

        /// <summary> E. Africa Standard Time [E. Africa Standard Time(Nairobi)]</summary>
        public const string Timezone55 = "E. Africa Standard Time";

        /// <summary> Arabic Standard Time [Arabic Standard Time(Baghdad)]</summary>
        public const string Timezone56 = "Arabic Standard Time";

        /// <summary> Iran Standard Time [Iran Standard Time(Tehran)]</summary>
        public const string Timezone57 = "Iran Standard Time";

        /// <summary> Georgian Standard Time [Georgian Standard Time(Tbilisi)]</summary>
        public const string Timezone58 = "Georgian Standard Time";

        /// <summary> Arabian Standard Time [Arabian Standard Time(Abu Dhabi Muscat)]</summary>
        public const string Timezone59 = "Arabian Standard Time";

        /// <summary> Caucasus Standard Time [Caucasus Standard Time(Yerevan)]</summary>
        public const string Timezone60 = "Caucasus Standard Time";

        /// <summary> Azerbaijan Standard Time [Azerbaijan Standard Time(Baku)]</summary>
        public const string Timezone61 = "Azerbaijan Standard Time";

        /// <summary> Mauritius Standard Time [Mauritius Standard Time(Port Louis)]</summary>
        public const string Timezone62 = "Mauritius Standard Time";

        /// <summary> Afghanistan Standard Time [Afghanistan Standard Time(Kabul)]</summary>
        public const string Timezone63 = "Afghanistan Standard Time";

        /// <summary> Ekaterinburg Standard Time [Ekaterinburg Standard Time(Ekaterinburg)]</summary>
        public const string Timezone64 = "Ekaterinburg Standard Time";

        /// <summary> West Asia Standard Time [West Asia Standard Time(Islamabad Karachi)]</summary>
        public const string Timezone65 = "West Asia Standard Time";

        /// <summary> Pakistan Standard Time [Pakistan Standard Time(Islamabad Karachi)]</summary>
        public const string Timezone66 = "Pakistan Standard Time";

        /// <summary> India Standard Time [India Standard Time(Chennai Kolkata Mumbai New Delhi)]</summary>
        public const string Timezone67 = "India Standard Time";

        /// <summary> Sri Lanka Standard Time [Sri Lanka Standard Time(Sri Jayawardenepura)]</summary>
        public const string Timezone68 = "Sri Lanka Standard Time";

        /// <summary> Nepal Standard Time [Nepal Standard Time(Kathmandu)]</summary>
        public const string Timezone69 = "Nepal Standard Time";

        /// <summary> Central Asia Standard Time [Central Asia Standard Time(Astana)]</summary>
        public const string Timezone70 = "Central Asia Standard Time";

        /// <summary> N. Central Asia Standard Time [N. Central Asia Standard Time(Novosibirsk)]</summary>
        public const string Timezone71 = "N. Central Asia Standard Time";

        /// <summary> Bangladesh Standard Time [Bangladesh Standard Time(Astana Dhaka)]</summary>
        public const string Timezone72 = "Bangladesh Standard Time";

        /// <summary> Myanmar Standard Time [Myanmar Standard Time(Yangon [Rangoon])]</summary>
        public const string Timezone73 = "Myanmar Standard Time";

        /// <summary> SE Asia Standard Time [SE Asia Standard Time(Bangkok HanoiJakarta)]</summary>
        public const string Timezone74 = "SE Asia Standard Time";

        /// <summary> North Asia Standard Time [North Asia Standard Time(Krasnoyarsk)]</summary>
        public const string Timezone75 = "North Asia Standard Time";

        /// <summary> China Standard Time [China Standard Time(Beijing Chongqing Hong Kong SAR Urumqi)]</summary>
        public const string Timezone76 = "China Standard Time";

        /// <summary> Taipei Standard Time [Taipei Standard Time(Taipei)]</summary>
        public const string Timezone77 = "Taipei Standard Time";

        /// <summary> W. Australia Standard Time [W. Australia Standard Time(Perth)]</summary>
        public const string Timezone78 = "W. Australia Standard Time";

        /// <summary> North Asia East Standard Time [North Asia East Standard Time(Irkutsk)]</summary>
        public const string Timezone79 = "North Asia East Standard Time";

        /// <summary> Malay Peninsula Standard Time [Malay Peninsula Standard Time(Kuala Lumpur Singapore)]</summary>
        public const string Timezone80 = "Malay Peninsula Standard Time";

        /// <summary> Ulaanbaatar Standard Time [Ulaanbaatar Standard Time(Ulaanbaatar)]</summary>
        public const string Timezone81 = "Ulaanbaatar Standard Time";

        /// <summary> Korea Standard Time [Korea Standard Time(Seoul)]</summary>
        public const string Timezone82 = "Korea Standard Time";

        /// <summary> Tokyo Standard Time [Tokyo Standard Time(Osaka Sapporo Tokyo)]</summary>
        public const string Timezone83 = "Tokyo Standard Time";

        /// <summary> Yakutsk Standard Time [Yakutsk Standard Time(Yakutsk)]</summary>
        public const string Timezone84 = "Yakutsk Standard Time";

        /// <summary> AUS Central Standard Time [AUS Central Standard Time(Darwin Central Australia)]</summary>
        public const string Timezone85 = "AUS Central Standard Time";

        /// <summary> Cen. Australia Standard Time [Cen. Australia Standard Time(Adelaide)]</summary>
        public const string Timezone86 = "Cen. Australia Standard Time";

        /// <summary> AUS Eastern Standard Time [AUS Eastern Standard Time(Canberra Melbourne Sydney)]</summary>
        public const string Timezone87 = "AUS Eastern Standard Time";

        /// <summary> E. Australia Standard Time [E. Australia Standard Time(Brisbane East Australia)]</summary>
        public const string Timezone88 = "E. Australia Standard Time";

        /// <summary> Tasmania Standard Time [Tasmania Standard Time(Hobart Tasmania)]</summary>
        public const string Timezone89 = "Tasmania Standard Time";

        /// <summary> Vladivostok Standard Time [Vladivostok Standard Time(Vladivostok)]</summary>
        public const string Timezone90 = "Vladivostok Standard Time";

        /// <summary> West Pacific Standard Time [West Pacific Standard Time(Guam Himeharu Covenant Townshi Port Mor Townshi)]</summary>
        public const string Timezone91 = "West Pacific Standard Time";

        /// <summary> Central Pacific Standard Time [Central Pacific Standard Time(Magadan Solomon Islands New Caledonia)]</summary>
        public const string Timezone92 = "Central Pacific Standard Time";

        /// <summary> Magadan Standard Time [Magadan Standard Time(Magadan)]</summary>
        public const string Timezone93 = "Magadan Standard Time";

        /// <summary> Fiji Standard Time [Fiji Standard Time(Kamchatka Fiji Marshall Townshi)]</summary>
        public const string Timezone94 = "Fiji Standard Time";

        /// <summary> New Zealand Standard Time [New Zealand Standard Time(Auckland Wellington)]</summary>
        public const string Timezone95 = "New Zealand Standard Time";

        /// <summary> Kamchatka Standard Time [Kamchatka Standard Time(Petropavlovsk Kamchatsky - Old Port)]</summary>
        public const string Timezone96 = "Kamchatka Standard Time";

        /// <summary> GMT+12 [(GMT+12:00) Coordinated Universal Time+12]</summary>
        public const string Timezone97 = "GMT+12";

        /// <summary> Tonga Standard Time [Tonga Standard Time(Nuku&#39;alofa)]</summary>
        public const string Timezone98 = "Tonga Standard Time";
    }
}

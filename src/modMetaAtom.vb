Option Explicit On

Imports System.IO.MemoryStream
Imports System.IO
Imports System.Text
Imports System.Net

Module modMetaAtom
#Region "Global Values"
    ''' <summary>
    ''' Values stored in atomDefinition.container_state. The second scan in UpdateTags switches on
    ''' them: CHILD_ATOM and UNKNOWN_ATOM_TYPE bodies are skipped, PARENT_ATOM bodies are entered,
    ''' and DUAL_STATE_ATOM bodies are entered only for meta.
    ''' </summary>
    Public Const PARENT_ATOM As Integer = 0
    Public Const SIMPLE_PARENT_ATOM As Integer = 1
    Public Const DUAL_STATE_ATOM As Integer = 2
    Public Const CHILD_ATOM As Integer = 3
    Public Const UNKNOWN_ATOM_TYPE As Integer = 4
    ''' <summary>
    ''' Values stored in atomDefinition.presence_requirements by the KnownAtoms rows; no shown
    ''' method reads them back.
    ''' </summary>
    Public Const REQUIRED_ONCE As Integer = 30
    Public Const REQUIRED_ONE As Integer = 31
    Public Const REQUIRED_VARIABLE As Integer = 32
    Public Const PARENT_SPECIFIC As Integer = 33
    Public Const OPTIONAL_ONCE As Integer = 34
    Public Const OPTIONAL_ONE As Integer = 35
    Public Const OPTIONAL_MANY As Integer = 36
    Public Const REQ_FAMILIAL_ONE As Integer = 35
    Public Const UKNOWN_REQUIREMENTS As Integer = 38
    ''' <summary>
    ''' Values stored in atomDefinition.box_type. The scan checks only VERSIONED_ATOM, and only on
    ''' parent atoms, to decide whether 8 more bytes sit between the header and the first child.
    ''' </summary>
    Public Const SIMPLE_ATOM As Integer = 8
    Public Const VERSIONED_ATOM As Integer = 12
    Public Const EXTENDED_ATOM As Integer = 52
    Public Const PACKED_LANG_ATOM As Integer = 53
    Public Const UNKNOWN_ATOM As Integer = 59

    ''' <summary>
    ''' One row of the KnownAtoms table: a four-character atom name, the parents it may appear
    ''' under, how the scanner walks it, its presence rule and its header form.
    ''' </summary>
    Structure atomDefinition
        Dim known_atom_name As String
        ''' <summary>
        ''' Allowed parents, one name per entry, built by the constructor from a dotted string. The
        ''' markers FILE_LEVEL, _ANY_LEVEL and the other upper-case words are stored as ordinary
        ''' entries.
        ''' </summary>
        Dim known_parent_atoms() As String
        Dim container_state As UInteger
        Dim presence_requirements As Integer
        Dim box_type As UInteger

        Public Sub New(ByVal known_atom_name As String, ByVal known_parent_atoms As String, container_state As UInteger, ByVal presence_requirements As Integer, ByVal box_type As UInteger)
            Me.known_atom_name = known_atom_name
            ' Splitting on '.' turns "mdia.meta.minf" into three parent names. A string with no
            ' dot, such as "moov", gives a one-element array.
            Me.known_parent_atoms = known_parent_atoms.Split(".".ToCharArray)
            Me.container_state = container_state
            Me.presence_requirements = presence_requirements
            Me.box_type = box_type
        End Sub
    End Structure
    ''' <summary>
    ''' One atom held in memory. For atoms copied from the source file, atom_data holds the whole
    ''' atom, header included. For atoms built in UpdateTags, it holds only the header bytes or a
    ''' finished leaf, and it stays empty for the udta, meta and ilst containers until their sizes
    ''' are known.
    ''' </summary>
    Structure AtomicInfo
        Dim atom_name As String
        ''' <summary>
        ''' Absolute offset of the atom's size field for atoms read from the file; built atoms set
        ''' it to 0. UpdateTags uses the moov value to turn stco file offsets into offsets inside
        ''' the moov bytes.
        ''' </summary>
        Dim atom_position As UInteger
        Dim atom_length As UInteger
        Dim atom_data() As Byte
    End Structure

    ''' <summary>
    ''' A plain atom header is a 4-byte big-endian size followed by a 4-byte name, so 8 is also the
    ''' smallest size UpdateTags accepts.
    ''' </summary>
    Public Const AtomHeaderLength As UInteger = 8
    ''' <summary>
    ''' Dotted path of the container chain that UpdateTags appends: udta holding meta holding ilst,
    ''' placed inside moov.
    ''' </summary>
    Public Const ITunesAtomPath = "moov.udta.meta.ilst"

    ''' <summary>
    ''' Lookup table searched by GetAtomDef on name alone, so the first row wins when a name
    ''' repeats, as name, alac, sbgp and rtp do. Row 0 is the fallback for any name not found, so
    ''' unknown atoms get UNKNOWN_ATOM_TYPE and are skipped whole by the scan. Of the parent rows,
    ''' only ipro has VERSIONED_ATOM. Names such as "(..)" and "----" match only atoms with exactly
    ''' those four characters.
    ''' </summary>
    Public KnownAtoms() As atomDefinition = {New atomDefinition("<()>", "_ANY_LEVEL", UNKNOWN_ATOM_TYPE, UKNOWN_REQUIREMENTS, UNKNOWN_ATOM), _
                                            New atomDefinition("ftyp", "FILE_LEVEL", CHILD_ATOM, REQUIRED_ONCE, SIMPLE_ATOM), _
                                            New atomDefinition("moov", "FILE_LEVEL", PARENT_ATOM, REQUIRED_ONCE, SIMPLE_ATOM), _
                                            New atomDefinition("mdat", "FILE_LEVEL", CHILD_ATOM, OPTIONAL_MANY, SIMPLE_ATOM), _
                                            New atomDefinition("pdin", "FILE_LEVEL", CHILD_ATOM, OPTIONAL_ONCE, VERSIONED_ATOM), _
                                            New atomDefinition("moof", "FILE_LEVEL", PARENT_ATOM, OPTIONAL_MANY, SIMPLE_ATOM), _
                                              New atomDefinition("mfhd", "moof", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                              New atomDefinition("traf", "moof", PARENT_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                New atomDefinition("tfhd", "traf", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                                New atomDefinition("trun", "traf", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                            New atomDefinition("mfra", "FILE_LEVEL", PARENT_ATOM, OPTIONAL_ONCE, SIMPLE_ATOM), _
                                              New atomDefinition("tfra", "mfra", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                              New atomDefinition("mfro", "mfra", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                            New atomDefinition("free", "_ANY_LEVEL", CHILD_ATOM, OPTIONAL_MANY, SIMPLE_ATOM), _
                                            New atomDefinition("skip", "_ANY_LEVEL", CHILD_ATOM, OPTIONAL_MANY, SIMPLE_ATOM), _
                                            New atomDefinition("uuid", "_ANY_LEVEL", CHILD_ATOM, REQUIRED_ONCE, EXTENDED_ATOM), _
                                              New atomDefinition("mvhd", "moov", CHILD_ATOM, REQUIRED_ONCE, VERSIONED_ATOM), _
                                              New atomDefinition("iods", "moov", CHILD_ATOM, OPTIONAL_ONCE, VERSIONED_ATOM), _
                                              New atomDefinition("drm", "moov", CHILD_ATOM, OPTIONAL_ONCE, VERSIONED_ATOM), _
                                              New atomDefinition("trak", "moov", PARENT_ATOM, OPTIONAL_MANY, SIMPLE_ATOM), _
                                                New atomDefinition("tkhd", "trak", CHILD_ATOM, OPTIONAL_MANY, VERSIONED_ATOM), _
                                                New atomDefinition("tref", "trak", PARENT_ATOM, OPTIONAL_MANY, SIMPLE_ATOM), _
                                                New atomDefinition("mdia", "trak", PARENT_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                New atomDefinition("tapt", "trak", PARENT_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                  New atomDefinition("clef", "tapt", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                  New atomDefinition("prof", "tapt", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                  New atomDefinition("enof", "tapt", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                  New atomDefinition("mdhd", "mdia", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                  New atomDefinition("minf", "mdia", PARENT_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                    New atomDefinition("hdlr", "mdia.meta.minf", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("vmhd", "minf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("smhd", "minf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("hmhd", "minf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("nmhd", "minf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("gmhd", "minf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("dinf", "minf.meta", PARENT_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("url", "dinf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("urn", "dinf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("dref", "dinf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("stbl", "minf", PARENT_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("stts", "stbl", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("ctts", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("stsd", "stbl", DUAL_STATE_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("stsz", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("stz2", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("stsc", "stbl", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("stco", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("co64", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("stss", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("stsh", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("stdp", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("padb", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("sdtp", "stbl.traf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("sbgp", "stbl.traf", CHILD_ATOM, OPTIONAL_MANY, VERSIONED_ATOM), _
                                                      New atomDefinition("sbgp", "stbl", CHILD_ATOM, OPTIONAL_MANY, VERSIONED_ATOM), _
                                                      New atomDefinition("stps", "stbl", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("edts", "trak", PARENT_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("elst", "edts", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("udta", "moov.trak", PARENT_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("meta", "FILE_LEVEL.moov.trak.udta", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                  New atomDefinition("mvex", "moov", PARENT_ATOM, OPTIONAL_ONCE, SIMPLE_ATOM), _
                                                    New atomDefinition("mehd", "mvex", CHILD_ATOM, OPTIONAL_ONCE, VERSIONED_ATOM), _
                                                    New atomDefinition("trex", "mvex", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                                  New atomDefinition("subs", "stbl.traf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("xml", "meta", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("bxml", "meta", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("iloc", "meta", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("pitm", "meta", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("ipro", "meta", PARENT_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("infe", "meta", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("iinf", "meta", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("sinf", "ipro.drms.drmi", PARENT_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("frma", "sinf", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("imif", "sinf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("schm", "sinf.srpp", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("schi", "sinf.srpp", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("skcr", "sinf", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("user", "schi", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                        New atomDefinition("key", "schi", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("iviv", "schi", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                        New atomDefinition("righ", "schi", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                        New atomDefinition("name", "schi", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                        New atomDefinition("priv", "schi", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("iKMS", "schi", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                          New atomDefinition("iSFM", "schi", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                          New atomDefinition("iSLT", "schi", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("IKEY", "tref", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("hint", "tref", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("dpnd", "tref", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("ipir", "tref", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("mpod", "tref", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("sync", "tref", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("chap", "tref", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                  New atomDefinition("ipmc", "moov.meta", CHILD_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                    New atomDefinition("tims", "rtp", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                    New atomDefinition("tsro", "rtp", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                    New atomDefinition("snro", "rtp", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                    New atomDefinition("srpp", "srtp", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                                  New atomDefinition("hnti", "udta", PARENT_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                    New atomDefinition("rtp", "hnti", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                    New atomDefinition("sdp", "hnti", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                  New atomDefinition("hinf", "udta", PARENT_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                    New atomDefinition("name", "udta", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("trpy", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("nump", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("tpyl", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("totl", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("npck", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("maxr", "hinf", CHILD_ATOM, OPTIONAL_MANY, SIMPLE_ATOM), _
                                                      New atomDefinition("dmed", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("dimm", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("drep", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("tmin", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("tmax", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("pmax", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("dmax", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("payt", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("tpay", "hinf", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                        New atomDefinition("drms", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("drmi", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("alac", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("mp4a", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("mp4s", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("mp4v", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("avc1", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("avcp", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("text", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("jpeg", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("tx3g", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("rtp", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("srtp", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                        New atomDefinition("enca", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("encv", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("enct", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("encs", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("samr", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("sawb", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("sawp", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("s263", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("sevc", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("sqcp", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("ssmv", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("tmcd", "stsd", DUAL_STATE_ATOM, REQ_FAMILIAL_ONE, VERSIONED_ATOM), _
                                                          New atomDefinition("alac", "alac", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("avcC", "avc1.drmi", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("damr", "samr.sawb", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("d263", "s263", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("dawp", "sawp", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("devc", "sevc", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("dqcp", "sqcp", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("dsmv", "ssmv", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                            New atomDefinition("bitr", "d263", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("btrt", "avc1", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("m4ds", "avc1", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                          New atomDefinition("ftab", "tx3g", CHILD_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                    New atomDefinition("cprt", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("titl", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("auth", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("perf", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("gnre", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("dscp", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("albm", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("yrrc", "udta", CHILD_ATOM, OPTIONAL_MANY, VERSIONED_ATOM), _
                                                    New atomDefinition("rtng", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("clsf", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("kywd", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("loci", "udta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("ID32", "meta", CHILD_ATOM, OPTIONAL_MANY, PACKED_LANG_ATOM), _
                                                    New atomDefinition("ilst", "meta", PARENT_ATOM, OPTIONAL_ONCE, SIMPLE_ATOM), _
                                                      New atomDefinition("----", "ilst", PARENT_ATOM, OPTIONAL_MANY, SIMPLE_ATOM), _
                                                        New atomDefinition("mean", "----", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                                        New atomDefinition("name", "----", CHILD_ATOM, REQUIRED_ONE, VERSIONED_ATOM), _
                                                      New atomDefinition("esds", "SAMPLE_DESC", CHILD_ATOM, REQUIRED_ONE, SIMPLE_ATOM), _
                                                      New atomDefinition("(..)", "ilst", PARENT_ATOM, REQ_FAMILIAL_ONE, SIMPLE_ATOM), _
                                                        New atomDefinition("data", "ITUNES_METADATA", CHILD_ATOM, PARENT_SPECIFIC, VERSIONED_ATOM)}

    ''' <summary>
    ''' Written big-endian into the 4-byte flags word of each data atom by InitMetaDataAtom. Text
    ''' fields use 1, a numeric genre uses 0, and cover art uses 13 or 14 depending on the image
    ''' file's extension.
    ''' </summary>
    Private Const AtomFlags_Data_Binary As Integer = 0
    Private Const AtomFlags_Data_Text As Integer = 1
    Private Const AtomFlags_Data_JPEGBinary As Integer = 13
    Private Const AtomFlags_Data_PNGBinary As Integer = 14
    Private Const AtomFlags_Data_UInt As Integer = 21
    Private Const AtomFlags_Data_uuid_binary As Integer = 88

    'ID3v1 genre names (the 80 standard ones, then Winamp's extension); MP4's gnre atom numbers them from 1
    Private ReadOnly ID3Genres() As String = {"Blues", "Classic Rock", "Country", "Dance", "Disco", "Funk", "Grunge", "Hip-Hop", "Jazz", "Metal", _
        "New Age", "Oldies", "Other", "Pop", "R&B", "Rap", "Reggae", "Rock", "Techno", "Industrial", "Alternative", "Ska", "Death Metal", _
        "Pranks", "Soundtrack", "Euro-Techno", "Ambient", "Trip-Hop", "Vocal", "Jazz+Funk", "Fusion", "Trance", "Classical", "Instrumental", _
        "Acid", "House", "Game", "Sound Clip", "Gospel", "Noise", "AlternRock", "Bass", "Soul", "Punk", "Space", "Meditative", _
        "Instrumental Pop", "Instrumental Rock", "Ethnic", "Gothic", "Darkwave", "Techno-Industrial", "Electronic", "Pop-Folk", "Eurodance", _
        "Dream", "Southern Rock", "Comedy", "Cult", "Gangsta", "Top 40", "Christian Rap", "Pop/Funk", "Jungle", "Native American", "Cabaret", _
        "New Wave", "Psychadelic", "Rave", "Showtunes", "Trailer", "Lo-Fi", "Tribal", "Acid Punk", "Acid Jazz", "Polka", "Retro", "Musical", _
        "Rock & Roll", "Hard Rock", "Folk", "Folk-Rock", "National Folk", "Swing", "Fast Fusion", "Bebob", "Latin", "Revival", "Celtic", _
        "Bluegrass", "Avantgarde", "Gothic Rock", "Progressive Rock", "Psychedelic Rock", "Symphonic Rock", "Slow Rock", "Big Band", "Chorus", _
        "Easy Listening", "Acoustic", "Humour", "Speech", "Chanson", "Opera", "Chamber Music", "Sonata", "Symphony", "Booty Bass", "Primus", _
        "Porn Groove", "Satire", "Slow Jam", "Club", "Tango", "Samba", "Folklore", "Ballad", "Power Ballad", "Rhythmic Soul", "Freestyle", _
        "Duet", "Punk Rock", "Drum Solo", "A capella", "Euro-House", "Dance Hall", "Goa", "Drum & Bass", "Club-House", "Hardcore", "Terror", _
        "Indie", "BritPop", "Negerpunk", "Polsk Punk", "Beat", "Christian Gangsta Rap", "Heavy Metal", "Black Metal", "Crossover", _
        "Contemporary Christian", "Christian Rock", "Merengue", "Salsa", "Thrash Metal", "Anime", "JPop", "Synthpop"}

    ''' <summary>
    ''' Field values, the "hdlr" and "mdirappl" literals and ID3 frame IDs are encoded as UTF-8.
    ''' </summary>
    Private ReadOnly CodePageUTF8 As System.Text.Encoding = System.Text.Encoding.UTF8
    ''' <summary>
    ''' Used for atom names and ID3 text. The © sign takes one byte in code page 1252 but two in
    ''' UTF-8, so 1252 keeps names such as "©ART" at the four bytes an atom name needs.
    ''' </summary>
    Private ReadOnly CodePage1252 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
#End Region

#Region "Read Bytes Functions"
    ''' <summary>
    ''' Reads len raw bytes at the current position and decodes them as UTF-8. The count returned by
    ''' Read is not checked, so past end of file the missing bytes stay zero and decode as NUL
    ''' characters.
    ''' </summary>
    Public Function ReadString(ByRef f As FileStream, ByVal len As UInteger) As String
        Dim s As String = ""
        Dim arr() As Byte
        ReDim arr(len - 1)
        f.Read(arr, 0, CInt(len))
        s = CodePageUTF8.GetString(arr)
        Erase arr
        Return s
    End Function
    ''' <summary>
    ''' Same as ReadString but decodes with code page 1252, where each byte is one character. A
    ''' 4-byte atom name therefore always gives a 4-character string that can be compared with
    ''' KnownAtoms names.
    ''' </summary>
    Public Function ReadString1252(ByRef f As FileStream, ByVal len As UInteger) As String
        Dim s As String = ""
        Dim arr() As Byte
        ReDim arr(len - 1)
        f.Read(arr, 0, CInt(len))
        s = CodePage1252.GetString(arr)
        Erase arr
        Return s
    End Function
    ''' <summary>
    ''' Returns the next byte, or 0 if nothing could be read, because the buffer starts zeroed.
    ''' </summary>
    Public Function ReadByte(ByRef f As FileStream) As Byte
        Dim temp(0) As Byte
        f.Read(temp, 0, 1)
        Return temp(0)
    End Function
    ''' <summary>
    ''' Allocates num bytes and fills them from the stream. UpdateTags uses it to copy each
    ''' top-level atom whole into memory.
    ''' </summary>
    Public Function ReadBytes(ByRef f As FileStream, ByVal num As UInteger) As Byte()
        Dim temp(num - 1) As Byte
        f.Read(temp, 0, CInt(num))
        Return temp
    End Function
    ''' <summary>
    ''' Reads a 4-byte big-endian value. BitConverter reads the bytes in host order, and
    ''' NetworkToHostOrder swaps them on little-endian hosts. For example, bytes 00 00 01 00 give
    ''' 256.
    ''' </summary>
    Public Function ReadUInt32(ByRef f As FileStream) As UInt32
        Dim retVal As Integer = 0
        Dim bytes(3) As Byte
        f.Read(bytes, 0, 4)
        retVal = BitConverter.ToInt32(bytes, 0)
        retVal = IPAddress.NetworkToHostOrder(retVal)
        Erase bytes
        Return CUInt(retVal)
    End Function
    ''' <summary>
    ''' Reads a 2-byte big-endian value by widening it to a 32-bit big-endian number and converting
    ''' that.
    ''' </summary>
    Public Function ReadUInt16(ByRef f As FileStream) As UInt16
        Dim retVal As Integer = 0
        Dim bytes(3) As Byte
        ' The two bytes go into slots 2 and 3, leaving slots 0 and 1 zero. Bytes 01 02 therefore
        ' become 00 00 01 02, which converts to 258.
        f.Read(bytes, 2, 2)
        retVal = BitConverter.ToInt32(bytes, 0)
        retVal = IPAddress.NetworkToHostOrder(retVal)
        Erase bytes
        Return CUShort(retVal)
    End Function
    ''' <summary>
    ''' Same decoding as ReadUInt32, but for any Stream. UpdateTags uses it on the MemoryStream that
    ''' holds the moov copy while it patches stco entries.
    ''' </summary>
    Public Function ReadUInt32Mem(ByRef f As Stream) As UInt32
        Dim retVal As Integer = 0
        Dim bytes(3) As Byte
        f.Read(bytes, 0, 4)
        retVal = BitConverter.ToInt32(bytes, 0)
        retVal = IPAddress.NetworkToHostOrder(retVal)
        Erase bytes
        Return CUInt(retVal)
    End Function

#End Region

#Region "utility functions"
    ''' <summary>
    ''' Returns the four big-endian bytes of int, the form used for atom sizes, flags and stco
    ''' offsets. For example, 34 gives 00 00 00 22.
    ''' </summary>
    Public Function ConvertIntToArray(ByVal int As Integer) As Byte()
        Dim retVal As Integer = 0
        Dim byteVal(3) As Byte
        retVal = IPAddress.HostToNetworkOrder(int)
        byteVal = BitConverter.GetBytes(retVal)
        Return byteVal
    End Function
#End Region

    ''' <summary>
    ''' Opens the file at path, reads a fixed sequence of fields with the reader helpers, then
    ''' closes it without returning anything.
    ''' </summary>
    Sub ScanAtoms(ByVal path As String)
        Dim firstAtomLen As UInteger
        Dim firstAtomName As String
        Dim firstAtomPos As UInteger
        Dim firstAtomType As String
        Dim firstAtomData() As Byte
        Dim f As FileStream
        Dim FL As UInteger
        Dim ifi As FileInfo

        ifi = New FileInfo(path)
        FL = CUInt(ifi.Length)
        f = ifi.OpenRead()
        f.Position = 0

        ' Reads start at a fixed absolute offset, in this order: 32-bit value, 4-byte name, 8 raw
        ' bytes, 16-bit value.
        f.Seek(61422, SeekOrigin.Begin)
        firstAtomPos = ReadUInt32(f)
        firstAtomType = ReadString1252(f, 4)
        firstAtomData = ReadBytes(f, 8)
        firstAtomLen = ReadUInt16(f)

        ' Replaces the 8 bytes just read with the 4-byte big-endian form of 100.
        firstAtomData = ConvertIntToArray(100)

        ' Reads two consecutive 10-byte runs. The first is decoded as UTF-8 and the second as
        ' 1252, and the second value overwrites the first.
        firstAtomName = ReadString(f, 10)
        firstAtomName = ReadString1252(f, 10)

        f.Close()
    End Sub

    ''' <summary>
    ''' Linear search of KnownAtoms by exact, case-sensitive name. Returns the index of the first
    ''' match, or 0 when nothing matches, so callers always receive a usable index into the table.
    ''' </summary>
    Function GetAtomDef(sAtom As String) As Integer
        GetAtomDef = 0
        For i As Integer = 0 To KnownAtoms.Length - 1
            If KnownAtoms(i).known_atom_name = sAtom Then
                GetAtomDef = i
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Case-insensitive search of ID3Genres. Returns the position plus one, so "rock", at index 17,
    ''' gives 18. Returns 0 when the name is not in the table, and UpdateTags then stores the genre
    ''' as free text instead.
    ''' </summary>
    Function GetGenreNum(ByVal strGenre As String) As Integer
        For i As Integer = 0 To ID3Genres.Length - 1
            If String.Compare(ID3Genres(i), strGenre, True) = 0 Then
                Return i + 1
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Writes a copy of the MP4 file strTempFile to strNewFile with a new udta/meta/hdlr/ilst tree
    ''' appended inside moov. The steps are: read every top-level atom into memory; scan the whole
    ''' tree for stco positions; build the tag atoms; size the containers bottom-up; then write,
    ''' patching the moov size and the stco chunk offsets. Returns "Song not saved", an exception
    ''' message, or "Song saved".
    ''' </summary>
    Function UpdateTags(strTempFile As String, strNewFile As String, strArtist As String, strAlbum As String, strTitle As String, _
                        strGenre As String, strStation As String, Optional strCover As String = Nothing) As String
        ' Default result, returned unchanged for a missing path or a malformed top-level atom.
        UpdateTags = "Song not saved"

        If strTempFile Is Nothing Then
            Return UpdateTags
        End If
        Dim ifi As FileInfo
        ifi = New FileInfo(strTempFile)
        ' Opened outside the Try below, so an error opening the source reaches the caller as an
        ' exception rather than as a returned message.
        Dim origF As FileStream = ifi.OpenRead()    '- original file
        ' Holds every top-level atom of the source in file order. It starts with 21 slots and
        ' grows as needed.
        Dim currentAtom(20) As AtomicInfo
        Dim currentAtomElement As Integer = 0
        ' Absolute file offsets of every stco atom found anywhere in the tree, needed later to
        ' shift chunk offsets.
        Dim stcoPositions As New List(Of UInteger)
        Dim atomPosition As UInteger
        Dim atomLen As UInteger
        Dim strCurrentAtom As String
        Dim curAtomDef As UInteger

        'scan the original file and create current atoms atom list
        origF.Position = 0
        ' First pass: walks only the top-level atoms, using each size field to jump to the next
        ' one.
        Do While origF.Position < origF.Length
            ' Doubles the capacity when full, so 21 slots become 42, then 84.
            If currentAtomElement > currentAtom.Length - 1 Then
                ReDim Preserve currentAtom(currentAtom.Length * 2 - 1)
            End If
            currentAtom(currentAtomElement).atom_position = CUInt(origF.Position)
            currentAtom(currentAtomElement).atom_length = ReadUInt32(origF)
            currentAtom(currentAtomElement).atom_name = ReadString1252(origF, 4)
            ' Rejects a size below 8 or one that runs past end of file. This also rejects the size
            ' values 0 and 1, so those atoms are never handled. The file is closed and "Song not
            ' saved" is returned.
            If currentAtom(currentAtomElement).atom_length < AtomHeaderLength OrElse _
               currentAtom(currentAtomElement).atom_length > origF.Length - currentAtom(currentAtomElement).atom_position Then
                origF.Close()
                Return UpdateTags
            End If
            ' Steps back over the 8 header bytes just read, so atom_data captures the atom from
            ' its size field onward. After this read, the stream sits at the next top-level atom.
            origF.Position = origF.Position - 8
            currentAtom(currentAtomElement).atom_data = ReadBytes(origF, currentAtom(currentAtomElement).atom_length)
            currentAtomElement += 1
        Loop
        ' Trims the array to the atoms actually read. An empty file leaves it with no elements.
        ReDim Preserve currentAtom(currentAtomElement - 1)
        ' Rewinds for the second pass, which walks nested atoms to find stco tables.
        origF.Position = 0

        ' Second pass: after each 8-byte header, the stream either skips the body or stays in
        ' place so the next header read is the first child. Containers are entered this way, and
        ' their children are visited in file order.
        Do While origF.Position < origF.Length
            atomPosition = CUInt(origF.Position)
            atomLen = ReadUInt32(origF)
            strCurrentAtom = ReadString1252(origF, 4)
            ' An unlisted name maps to row 0, whose UNKNOWN_ATOM_TYPE makes the body be skipped.
            curAtomDef = GetAtomDef(strCurrentAtom)

            ' Records where the stco atom starts in the file; its entries are rewritten later
            ' inside the moov copy.
            If strCurrentAtom = "stco" Then
                stcoPositions.Add(atomPosition)
            End If

            Select Case KnownAtoms(curAtomDef).container_state
                Case CHILD_ATOM, UNKNOWN_ATOM_TYPE
                    ' Skips the rest of the atom. For example, a 100-byte child moves the stream
                    ' 92 bytes past its header.
                    origF.Seek(atomLen - AtomHeaderLength, SeekOrigin.Current)
                Case PARENT_ATOM
                    ' In the table, only ipro is a versioned parent, and 8 extra bytes are skipped
                    ' before its first child.
                    If KnownAtoms(curAtomDef).box_type = VERSIONED_ATOM Then
                        origF.Seek(AtomHeaderLength, SeekOrigin.Current)
                    End If
                Case DUAL_STATE_ATOM
                    If KnownAtoms(curAtomDef).known_atom_name = "meta" Then
                        'we want to load the sub atoms of meta so we can add our sub-atoms
                        origF.Seek(4, SeekOrigin.Current)
                    Else
                        ' Other dual-state atoms, such as stsd and its sample entries, are skipped
                        ' whole.
                        origF.Seek(atomLen - AtomHeaderLength, SeekOrigin.Current)
                    End If
            End Select
        Loop
        origF.Close()

        ' The 21 slots are enough: four fixed container slots plus at most six fields of two atoms
        ' each use 16.
        Dim udta_atoms(20) As AtomicInfo
        Dim udta_element As Integer = 0
        Dim udta_bytes As MemoryStream = New MemoryStream()
        Dim temparr() As Byte

        ' Containers start with an empty atom_data and a length equal to their own header. The
        ' bottom-up loop later adds the children's sizes and builds the header bytes.
        udta_atoms(0).atom_name = "udta"
        udta_atoms(0).atom_length = AtomHeaderLength
        udta_atoms(0).atom_position = 0
        ReDim udta_atoms(0).atom_data(-1)

        udta_atoms(1).atom_name = "meta" 'MetaData atom
        ' meta is counted as 12: the 8-byte header plus the 4-byte version/flags word written
        ' after it in the bottom-up loop.
        udta_atoms(1).atom_length = AtomHeaderLength + 4        '12
        udta_atoms(1).atom_position = 0
        ReDim udta_atoms(1).atom_data(-1)

        udta_atoms(2).atom_name = "hdlr"
        ' hdlr is fully built here, so its atom_data is non-empty and the sizing loop treats it as
        ' a leaf.
        udta_atoms(2).atom_length = 24 + 10                     '34
        udta_atoms(2).atom_position = 0
        ReDim udta_atoms(2).atom_data(-1)

        ' The bytes written add up to the declared 34: 4 size + 4 name + 4 + 4 + 8 + 4 + 4 + 2.
        temparr = ConvertIntToArray(34)
        udta_bytes.Write(temparr, 0, temparr.Length)    '34
        temparr = CodePageUTF8.GetBytes("hdlr")
        udta_bytes.Write(temparr, 0, temparr.Length)    'hdlr
        temparr = ConvertIntToArray(0)
        udta_bytes.Write(temparr, 0, temparr.Length)    '0000000 (verion/flags, pre_defined)
        udta_bytes.Write(temparr, 0, temparr.Length)    '0000000 (handler type)
        temparr = CodePageUTF8.GetBytes("mdirappl")
        udta_bytes.Write(temparr, 0, temparr.Length)    'mdirappl (reserved 0's)
        temparr = ConvertIntToArray(0)
        udta_bytes.Write(temparr, 0, temparr.Length)    '0000000
        udta_bytes.Write(temparr, 0, temparr.Length)    '0000000
        ' Takes two of the four zero bytes in temparr, finishing the 34 bytes.
        udta_bytes.Write(temparr, 0, 2)                 '00 (name - null termed)
        udta_atoms(2).atom_data = udta_bytes.ToArray()

        udta_bytes.Dispose()

        udta_atoms(3).atom_name = "ilst"
        udta_atoms(3).atom_length = AtomHeaderLength
        udta_atoms(3).atom_position = 0
        ReDim udta_atoms(3).atom_data(-1)

        ' Each field adds two slots: an item atom header from InitAtom, then its data atom from
        ' InitMetaDataAtom. Both sit after ilst at index 3.
        udta_element = 3
        If Not String.IsNullOrEmpty(strArtist) Then
            temparr = CodePageUTF8.GetBytes(strArtist)
            udta_element += 1
            ' An item length of 24 + n covers its own 8-byte header plus a data atom of 16 + n.
            ' For "Abba", that is 28 for ©ART and 20 for data.
            InitAtom(udta_atoms, udta_element, "©ART", 24 + temparr.Length)
            udta_element += 1

            InitMetaDataAtom(udta_atoms, udta_element, temparr, AtomFlags_Data_Text)
        End If

        If Not String.IsNullOrEmpty(strTitle) Then
            temparr = CodePageUTF8.GetBytes(strTitle)
            udta_element += 1
            InitAtom(udta_atoms, udta_element, "©nam", 24 + temparr.Length)
            udta_element += 1

            InitMetaDataAtom(udta_atoms, udta_element, temparr, AtomFlags_Data_Text)
        End If

        If Not String.IsNullOrEmpty(strAlbum) Then
            temparr = CodePageUTF8.GetBytes(strAlbum)
            udta_element += 1
            InitAtom(udta_atoms, udta_element, "©alb", 24 + temparr.Length)
            udta_element += 1

            InitMetaDataAtom(udta_atoms, udta_element, temparr, AtomFlags_Data_Text)
        End If

        ' A genre found in ID3Genres is stored as a 2-byte number under gnre. Any other genre
        ' becomes a text ©gen item.
        If Not String.IsNullOrEmpty(strGenre) Then
            Dim genre_number As Integer = 0
            genre_number = GetGenreNum(strGenre)
            If Not genre_number = 0 Then
                udta_element += 1
                InitAtom(udta_atoms, udta_element, "gnre", 24 + 2)
                temparr = ConvertIntToArray(genre_number)
                ' Keeps the low two bytes of the big-endian value, so genre 18 becomes 00 00 00
                ' 12, then 00 12 after the resize.
                temparr(0) = temparr(2)
                temparr(1) = temparr(3)
                Array.Resize(temparr, 2)
                udta_element += 1
                InitMetaDataAtom(udta_atoms, udta_element, temparr, AtomFlags_Data_Binary)
            Else
                temparr = CodePageUTF8.GetBytes(strGenre)
                udta_element += 1
                InitAtom(udta_atoms, udta_element, "©gen", 24 + temparr.Length)
                udta_element += 1
                InitMetaDataAtom(udta_atoms, udta_element, temparr, AtomFlags_Data_Text)
            End If
        End If

        ' The station text is stored in the ©cmt item.
        If Not String.IsNullOrEmpty(strStation) Then
            temparr = CodePageUTF8.GetBytes(strStation)
            udta_element += 1
            InitAtom(udta_atoms, udta_element, "©cmt", 24 + temparr.Length)
            udta_element += 1
            InitMetaDataAtom(udta_atoms, udta_element, temparr, AtomFlags_Data_Text)
        End If

        ' The whole image file is read into memory. The extension picks the JPEG or PNG data flag,
        ' and an image with neither leaves out the covr item.
        If Not String.IsNullOrEmpty(strCover) Then
            Dim strJPGExts As String = ".jpg.jpeg.jpe"
            Dim strPNGExts As String = ".png"
            Dim appFI As System.IO.FileInfo
            appFI = New System.IO.FileInfo(strCover)
            Dim arrImage() As Byte
            Dim iType As UInteger
            Dim bQuit As Boolean
            If appFI.Exists Then
                ' The buffer is sized from the file length, so it holds the whole image in one
                ' read.
                ReDim arrImage(appFI.Length - 1)
                Dim appFS As Stream = appFI.OpenRead
                appFS.Read(arrImage, 0, appFI.Length)
                appFS.Close()
                If strJPGExts.Contains(appFI.Extension) Then
                    iType = AtomFlags_Data_JPEGBinary
                ElseIf strPNGExts.Contains(appFI.Extension) Then
                    iType = AtomFlags_Data_PNGBinary
                Else
                    bQuit = True
                End If

                If Not bQuit Then
                    udta_element += 1
                    InitAtom(udta_atoms, udta_element, "covr", 24 + arrImage.Length)
                    udta_element += 1
                    InitMetaDataAtom(udta_atoms, udta_element, arrImage, iType)
                    Erase arrImage
                End If
            End If
        End If

        ' Drops the unused slots, so the last index is udta_element.
        Array.Resize(udta_atoms, udta_element + 1)
        Dim sz As UInteger = 0

        ' Walks from the last atom back to the first. sz accumulates the bytes of built atoms;
        ' when a container (empty atom_data) is reached, it absorbs sz, and sz becomes its full
        ' size. This works because each container's children are exactly all the atoms after it.
        ' With only "Abba": data 20, plus the ©ART header 8, gives 28; ilst is 36; adding hdlr 34
        ' gives 70; meta is 82; udta is 90.
        For a As Integer = udta_element To 0 Step -1
            If Not udta_atoms(a).atom_data.Length = 0 Then
                sz += udta_atoms(a).atom_data.Length
            Else
                ' Before this, atom_length holds only the container's own header size, 8 or 12.
                udta_atoms(a).atom_length += sz
                sz = udta_atoms(a).atom_length
                udta_bytes = New MemoryStream
                temparr = ConvertIntToArray(udta_atoms(a).atom_length)
                udta_bytes.Write(temparr, 0, temparr.Length)
                temparr = CodePage1252.GetBytes(udta_atoms(a).atom_name)
                udta_bytes.Write(temparr, 0, temparr.Length)
                ' Adds meta's 4-byte zero version/flags word, which its starting length of 12
                ' already counts.
                If udta_atoms(a).atom_name = "meta" Then
                    temparr = ConvertIntToArray(0)
                    udta_bytes.Write(temparr, 0, temparr.Length)
                End If
                udta_atoms(a).atom_data = udta_bytes.ToArray()
                udta_bytes.Dispose()
            End If
        Next

        Dim bProcessed As Boolean = False
        Dim newF As Stream = Nothing

        Try
            ' CreateNew throws if strNewFile already exists, and that error comes back as the
            ' returned message.
            newF = New FileStream(strNewFile, FileMode.CreateNew)
            ' Total size of the new udta tree. Every byte after moov's original end moves by this
            ' amount.
            Dim udta_len As UInteger = udta_atoms(0).atom_length

            ' Copies top-level atoms in their original order, changing only moov.
            For a As Integer = 0 To currentAtomElement - 1
                If currentAtom(a).atom_name = "moov" Then
                    ' moov grows by the appended tree. For example, 1000 + 90 gives 1090, written
                    ' big-endian over the first four bytes of the copy.
                    currentAtom(a).atom_length += udta_len

                    'moov atom length needs to be altered
                    temparr = ConvertIntToArray(CInt(currentAtom(a).atom_length))
                    Dim i As Integer
                    For i = 0 To 3
                        currentAtom(a).atom_data(i) = temparr(i)
                    Next

                    ' Copies the moov bytes into a MemoryStream so the stco entries can be read
                    ' and overwritten in place.
                    udta_bytes = New MemoryStream(currentAtom(a).atom_data.Length)
                    udta_bytes.Write(currentAtom(a).atom_data, 0, currentAtom(a).atom_data.Length)
                    For Each stcoPosition As UInteger In stcoPositions
                        ' Turns the stco file offset into an offset inside the moov copy. Adding
                        ' 12 steps past the 8-byte header and the 4-byte version/flags to reach
                        ' the 32-bit entry count.
                        udta_bytes.Seek((stcoPosition - currentAtom(a).atom_position) + 12, SeekOrigin.Begin)
                        Dim stco_count As UInteger = ReadUInt32Mem(udta_bytes)
                        Dim iLoc As UInteger

                        For n As UInteger = 1 To stco_count
                            iLoc = ReadUInt32Mem(udta_bytes)

                            ' Each chunk offset that points past the start of moov is moved by
                            ' udta_len, because the appended tree pushes later data back. Offsets
                            ' before moov keep their value.
                            If iLoc > currentAtom(a).atom_position Then
                                iLoc += udta_len
                                temparr = ConvertIntToArray(iLoc)
                                ' Steps back over the value just read so the new offset overwrites
                                ' it in place.
                                udta_bytes.Position = udta_bytes.Position - 4
                                udta_bytes.Write(temparr, 0, temparr.Length)
                            End If
                        Next
                    Next

                    currentAtom(a).atom_data = udta_bytes.ToArray()
                    udta_bytes.Dispose()

                    'write the new moov atom
                    newF.Write(currentAtom(a).atom_data, 0, currentAtom(a).atom_data.Length)

                    ' The tree goes straight after the old moov contents, inside moov's new
                    ' length, making udta moov's last child. Writing slots in index order lays out
                    ' each container header before its children.
                    For x As Integer = 0 To udta_element
                        newF.Write(udta_atoms(x).atom_data, 0, udta_atoms(x).atom_data.Length)
                    Next
                    bProcessed = True
                Else
                    ' Other top-level atoms are copied byte for byte from the first pass.
                    newF.Write(currentAtom(a).atom_data, 0, currentAtom(a).atom_length)
                End If
            Next
            newF.Close()
        Catch ex As Exception
            If newF IsNot Nothing Then newF.Close()
            ' The partly written target is closed and kept, and the exception text becomes the
            ' result.
            Return ex.Message
        End Try
        UpdateTags = "Song saved"
    End Function

    'MP3 file format: [ID3v2 header] [ID2v2.4 tags] [actual data tracks] [ID3v1 tags]
    Function UpdateMP3Tags(strTempFile As String, strNewFile As String, strArtist As String, strAlbum As String, strTitle As String, _
                        strGenre As String, strStation As String, Optional strCover As String = Nothing) As String
        ' Builds ID3v2.3 frames in memory, then writes a 10-byte ID3 header, the frames and the
        ' entire original file to strNewFile.
        Dim mimeType As String
        Dim bQuit As Boolean
        Dim header_tags As MemoryStream = New MemoryStream()
        Dim temparr() As Byte

        ' Text frame: 4-byte ID, 4-byte big-endian size, two zero flag bytes, encoding byte 0,
        ' then the text in code page 1252.
        If Not String.IsNullOrEmpty(strArtist) Then
            temparr = CodePageUTF8.GetBytes("TPE1")
            header_tags.Write(temparr, 0, temparr.Length)
            ' The size counts the encoding byte plus one byte per character, which matches the
            ' 1252 byte count. For example, "Abba" gives 5.
            temparr = ConvertIntToArray(CInt(strArtist.Length + 1))
            header_tags.Write(temparr, 0, temparr.Length)
            ' The first two zeros are the frame flags; the third is the encoding byte counted in
            ' the size.
            header_tags.WriteByte(0)
            header_tags.WriteByte(0)
            header_tags.WriteByte(0)
            temparr = CodePage1252.GetBytes(strArtist)
            header_tags.Write(temparr, 0, temparr.Length)
        End If

        If Not String.IsNullOrEmpty(strTitle) Then
            temparr = CodePageUTF8.GetBytes("TIT2")
            header_tags.Write(temparr, 0, temparr.Length)
            temparr = ConvertIntToArray(CInt(strTitle.Length + 1))
            header_tags.Write(temparr, 0, temparr.Length)
            header_tags.WriteByte(0)
            header_tags.WriteByte(0)
            header_tags.WriteByte(0)
            temparr = CodePage1252.GetBytes(strTitle)
            header_tags.Write(temparr, 0, temparr.Length)
        End If

        If Not String.IsNullOrEmpty(strAlbum) Then
            temparr = CodePageUTF8.GetBytes("TALB")
            header_tags.Write(temparr, 0, temparr.Length)
            temparr = ConvertIntToArray(CInt(strAlbum.Length + 1))
            header_tags.Write(temparr, 0, temparr.Length)
            header_tags.WriteByte(0)
            header_tags.WriteByte(0)
            header_tags.WriteByte(0)
            temparr = CodePage1252.GetBytes(strAlbum)
            header_tags.Write(temparr, 0, temparr.Length)
        End If

        ' The genre is always written as a TCON text frame.
        If Not String.IsNullOrEmpty(strGenre) Then
            temparr = CodePageUTF8.GetBytes("TCON")
            header_tags.Write(temparr, 0, temparr.Length)
            temparr = ConvertIntToArray(CInt(strGenre.Length + 1))
            header_tags.Write(temparr, 0, temparr.Length)
            header_tags.WriteByte(0)
            header_tags.WriteByte(0)
            header_tags.WriteByte(0)
            temparr = CodePage1252.GetBytes(strGenre)
            header_tags.Write(temparr, 0, temparr.Length)
            Dim genre_number As Integer = 0
            genre_number = GetGenreNum(strGenre)
            If Not genre_number = 0 Then
            End If
        End If

        ' The image extension picks the MIME string. If it is neither JPEG nor PNG, the APIC frame
        ' is left out.
        If Not String.IsNullOrEmpty(strCover) Then
            Dim strJPGExts As String = ".jpg.jpeg.jpe"
            Dim strPNGExts As String = ".png"
            Dim appFI As System.IO.FileInfo
            appFI = New System.IO.FileInfo(strCover)
            Dim arrImage() As Byte
            If appFI.Exists Then
                ReDim arrImage(appFI.Length - 1)
                Dim appFS As Stream = appFI.OpenRead
                appFS.Read(arrImage, 0, appFI.Length)
                appFS.Close()
                If strJPGExts.Contains(appFI.Extension) Then
                    mimeType = "image/jpg"
                ElseIf strPNGExts.Contains(appFI.Extension) Then
                    mimeType = "image/png"
                Else
                    bQuit = True
                End If

                If Not bQuit Then
                    temparr = CodePageUTF8.GetBytes("APIC")
                    header_tags.Write(temparr, 0, temparr.Length)
                    ' 13 covers the encoding byte, the 9-character MIME string, its zero
                    ' terminator, the picture-type byte and the empty description's terminator.
                    temparr = ConvertIntToArray(arrImage.Length + 13)
                    header_tags.Write(temparr, 0, temparr.Length)
                    header_tags.WriteByte(0)
                    header_tags.WriteByte(0)
                    header_tags.WriteByte(0)
                    temparr = CodePageUTF8.GetBytes(mimeType)
                    header_tags.Write(temparr, 0, temparr.Length)
                    header_tags.WriteByte(0)
                    ' The picture-type byte is written as 3, and the zero after it ends an empty
                    ' description.
                    header_tags.WriteByte(3)
                    header_tags.WriteByte(0)
                    header_tags.Write(arrImage, 0, arrImage.Length)
                    Erase arrImage
                End If
            End If
        End If

        ' ID3 header: "ID3", version bytes 3 and 0, a zero flags byte, then a 4-byte size.
        Dim id3v2 As MemoryStream = New MemoryStream()
        temparr = CodePageUTF8.GetBytes("ID3")
        id3v2.Write(temparr, 0, temparr.Length)
        id3v2.WriteByte(3)
        id3v2.WriteByte(0)
        id3v2.WriteByte(0)
        Dim value As Integer = CInt(header_tags.Length)
        ' Spreads the frame length into four 7-bit groups so that no size byte has its top bit
        ' set. For example, 300 gives 00 00 02 2C, that is, 2×128 + 44.
        Dim id3v2_chunk_size As Integer = (value And &H7F) Or _
                                          ((value And &H3F80) << 1) Or _
                                          ((value And &H1FC000) << 2) Or _
                                          ((value And &HFE00000) << 3)
        temparr = ConvertIntToArray(id3v2_chunk_size)
        id3v2.Write(temparr, 0, temparr.Length)
        ' The whole source file is loaded into memory and appended unchanged after the new tag.
        Dim appIF As New FileInfo(strTempFile)
        Dim origF As Stream = appIF.OpenRead()
        Dim orig(appIF.Length - 1) As Byte
        origF.Read(orig, 0, orig.Length)
        origF.Close()

        Try
            ' CreateNew fails if the target exists, and the exception text is returned instead of
            ' the success message.
            Dim newF As Stream = New FileStream(strNewFile, FileMode.CreateNew)
            temparr = id3v2.ToArray()
            newF.Write(temparr, 0, temparr.Length)
            temparr = header_tags.ToArray()
            newF.Write(temparr, 0, temparr.Length)
            newF.Write(orig, 0, orig.Length)
            newF.Close()
            header_tags.Dispose()
            id3v2.Dispose()
        Catch ex As Exception
            Return ex.Message
        End Try
        Return "Song saved as MP3"
    End Function

    Sub Read_stco_entries()
    End Sub

    ''' <summary>
    ''' Fills the slot with a complete data atom: a 16-byte header followed by the payload. For
    ''' "Abba" with the text flag, it holds 00 00 00 14, "data", 00 00 00 01, four zero bytes, then
    ''' the four text bytes.
    ''' </summary>
    Sub InitMetaDataAtom(ByRef udta_atoms() As AtomicInfo, ByRef udta_element As Integer, ByVal atom_data() As Byte, ByRef atom_flag As UInteger)
        udta_atoms(udta_element).atom_name = "data"
        'header + 4 flag + 4 country code + data length
        udta_atoms(udta_element).atom_length = 16 + atom_data.Length
        udta_atoms(udta_element).atom_position = 0

        Dim temp_atom_bytes As MemoryStream = New MemoryStream()
        Dim temparr() As Byte

        ' The size field equals 16 + payload length, so the item header from InitAtom, with 24 +
        ' n, covers exactly this atom plus its own 8 bytes.
        temparr = ConvertIntToArray(CInt(udta_atoms(udta_element).atom_length))
        temp_atom_bytes.Write(temparr, 0, temparr.Length)

        'atom_name
        temparr = CodePage1252.GetBytes("data")
        temp_atom_bytes.Write(temparr, 0, temparr.Length)   '4 bytes

        'atom_flag
        temparr = ConvertIntToArray(CInt(atom_flag))
        temp_atom_bytes.Write(temparr, 0, temparr.Length)

        'atom_country_code
        temparr = ConvertIntToArray(0)
        temp_atom_bytes.Write(temparr, 0, temparr.Length)

        temp_atom_bytes.Write(atom_data, 0, atom_data.Length)
        udta_atoms(udta_element).atom_data = temp_atom_bytes.ToArray()
        temp_atom_bytes.Dispose()

        Erase temparr
    End Sub

    ''' <summary>
    ''' Fills the slot with only the 8-byte header of an item atom whose declared length already
    ''' includes its children. The caller must place those children in the following slots. The
    ''' sizing loop in UpdateTags counts just these 8 header bytes for the slot.
    ''' </summary>
    Sub InitAtom(ByRef udta_atoms() As AtomicInfo, ByRef udta_element As Integer, ByVal atom_name As String, ByVal atom_length As UInteger)
        udta_atoms(udta_element).atom_name = atom_name
        udta_atoms(udta_element).atom_length = atom_length
        udta_atoms(udta_element).atom_position = 0

        Dim temp_atom_bytes As MemoryStream = New MemoryStream()
        Dim temparr() As Byte

        temparr = ConvertIntToArray(CInt(udta_atoms(udta_element).atom_length))
        temp_atom_bytes.Write(temparr, 0, temparr.Length)
        ' Encoding with 1252 keeps names such as "©nam" at exactly four bytes.
        temparr = CodePage1252.GetBytes(atom_name)
        temp_atom_bytes.Write(temparr, 0, temparr.Length)
        udta_atoms(udta_element).atom_data = temp_atom_bytes.ToArray()
        temp_atom_bytes.Dispose()

        Erase temparr
    End Sub
End Module

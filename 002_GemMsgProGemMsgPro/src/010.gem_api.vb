''' <summary>
''' Plain value structures whose fields mirror records exchanged with the message encode and decode
''' calls. Their field order and types fix the memory layout that Marshal.PtrToStructure and those
''' calls read. Most pair a count with an IntPtr list that holds that many pointers, each pointing
''' at one element record. The message classes copy such a list into an IntPtr array with
''' Marshal.Copy and then convert each pointer with PtrToStructure. Text fields are IntPtr values
''' pointing at null-terminated ANSI strings, read with Marshal.PtrToStringAnsi. DSHMSG is the
''' message header: callers fill it through set_dshmsg with a CoTaskMem body block, then set length
''' to the encoded size before sending.
''' </summary>
Public Structure DSHMSG
    ' *** 固定領域 ***
    Dim stream As Integer
    Dim [function] As Integer
    Dim wbit As Integer
    ''' <summary>
    ''' Senders overwrite this with the byte count the encoder reports before calling D_SendRequest
    ''' or D_SendResponse. Receivers size their decode buffers from it as Math.Max(minimum, length +
    ''' 1).
    ''' </summary>
    Dim length As Integer
    ''' <summary>
    ''' For outgoing messages this is a 4096-byte CoTaskMem block owned by the sending method, which
    ''' frees it after the send call returns.
    ''' </summary>
    Dim buffer As IntPtr
    ' *** 内部使用（ユーザが使用しない） ***
    Dim [error] As Integer
    Dim [next] As Integer
    Dim txtp As Integer
    Dim txtc As Integer
    ' *** ワーク ***
    Dim work1 As Integer
    Dim work2 As Integer
End Structure
''' <summary>
''' caack plus err_count and err_list follow the acknowledge-then-errors shape also seen in
''' TCACT_ERR_INFO, TOBJ_ERR_INFO and TLIMIT_ERR_LIST: a status code, followed by a count of entries
''' reached through one list pointer.
''' </summary>
Public Structure TACCESS_ERR_INFO
    Dim caack As Integer
    Dim err_count As Integer
    Dim err_list As IntPtr
End Structure
Public Structure TACCESS_ERR_PORT
    Dim port As Integer
    Dim errcode As Integer
    Dim errtext As IntPtr
End Structure
Public Structure TACCESS_INFO
    Dim accessmode As Integer
    Dim port_count As Integer
    Dim port_list As IntPtr
End Structure
''' <summary>
''' alcd is a single Byte placed between two IntPtr fields, so each field's size and position must
''' match the native record. Otherwise every later field, including the ceid pointers, is read from
''' the wrong offset.
''' </summary>
Public Structure TAL_INFO
    Dim alid As UInteger
    Dim name As IntPtr
    Dim alcd As Byte
    Dim altx As IntPtr
    Dim aled As Integer
    Dim ceon_name As IntPtr
    Dim ceid_on As UInteger
    Dim ceoff_name As IntPtr
    Dim ceid_off As UInteger
End Structure
Public Structure TAL_S5F1_INFO
    Dim on_off As Integer
    Dim alid As UInteger
    Dim alcd As Byte
    Dim altx As IntPtr
End Structure
Public Structure TAL_S5F6_LIST
    Dim count As Integer
    Dim al_list As IntPtr
End Structure
Public Structure TCACT_CONTENT
    Dim count As Integer
    Dim lotid As IntPtr
    Dim substid As IntPtr
End Structure
Public Structure TCACT_ERR_INFO
    Dim caack As Integer
    Dim err_count As Integer
    Dim err_list As IntPtr
End Structure
Public Structure TCACT_INFO
    Dim dataid As UInteger
    Dim caction As IntPtr
    Dim action_index As Integer
    Dim carspec As IntPtr
    Dim ptn As Integer
    Dim cp_count As Integer
    Dim cp_list As IntPtr
End Structure
Public Structure TCACT_PARA
    Dim cattrid As IntPtr
    Dim attr_index As Integer
    Dim cattrdata As IntPtr
End Structure
Public Structure TCACT_SLOT_INFO
    Dim count As Integer
    Dim slot_list As IntPtr
End Structure
Public Structure TCAR_INFO
    Dim capacity As Integer
    Dim usage As IntPtr
    Dim carid As IntPtr
    Dim map_status As Integer
    Dim id_status As Integer
    Dim acc_status As Integer
    Dim location As IntPtr
    Dim slot_count As Integer
    Dim slot_list As IntPtr
End Structure
Public Structure TCE_CONTENT
    Dim ceid As UInteger
    Dim rp_count As Integer
    Dim rp_list As IntPtr
    Dim next_rp As Integer
    Dim next_v As Integer
End Structure
Public Structure TCE_INFO
    Dim ceid As UInteger
    Dim name As IntPtr
    Dim ceed As Integer
    Dim rp_count As Integer
    Dim rpname As IntPtr
    Dim rpid As IntPtr
End Structure
Public Structure TCE_LINK
    Dim ceid As UInteger
    Dim count As Integer
    Dim rpid_list As IntPtr
End Structure
Public Structure TCE_LIST
    Dim count As Integer
    Dim ce_list As IntPtr
End Structure
Public Structure TCJ_CMD_ERR_INFO
    Dim acka As Integer
    Dim err_info As IntPtr
End Structure
Public Structure TCJ_CMD_INFO
    Dim ctljobid As IntPtr
    Dim cmd As Integer
    Dim cp_info As IntPtr
End Structure
Public Structure TCJ_INFO
    Dim objspec_flag As Integer
    Dim objspec As IntPtr
    Dim objtype_flag As Integer
    Dim objtype As IntPtr
    Dim objid As IntPtr
    Dim attr_count As Integer
    Dim attr_list As IntPtr
End Structure
Public Structure TCJ_TEXT_INFO
    Dim text_count As Integer
    Dim text_list As IntPtr
End Structure
Public Structure TCMD_PARA
    Dim cpname As IntPtr
    Dim cpval_fmt As Integer
    Dim cpval_size As Integer
    Dim cpval As IntPtr
End Structure
Public Structure TCTRL_RULE
    Dim name As IntPtr
    Dim fmt As Integer
    Dim asize As Integer
    Dim value As IntPtr
End Structure
Public Structure TCTRL_SPEC
    Dim prjobid As IntPtr
    Dim ctrl_rule_count As Integer
    Dim ctrl_rule_list As IntPtr
    Dim out_rule_count As Integer
    Dim out_rule_list As IntPtr
End Structure
Public Structure TEC_NAME
    Dim ecid As UInteger
    Dim name As IntPtr
    Dim format As Integer
    Dim asize As Integer
    Dim ecmin As IntPtr
    Dim ecmax As IntPtr
    Dim ecdef As IntPtr
    Dim units As IntPtr
End Structure
Public Structure TEC_NAME_LIST
    Dim count As Integer
    Dim name_list As IntPtr
End Structure
Public Structure TERCMD_ERR_INFO
    Dim hcack As Integer
    Dim err_count As Integer
    Dim cpname_list As IntPtr
    Dim cepack_list As IntPtr
End Structure
Public Structure TERCMD_INFO
    Dim objspec As IntPtr
    Dim rcmd As IntPtr
    Dim cp_count As Integer
    Dim cp_list As IntPtr
End Structure
Public Structure TERCMD_PARA
    Dim cpname As IntPtr
    Dim cpx_count As Integer
    Dim cpx_list As IntPtr
    Dim cpval_fmt As IntPtr
    Dim cpval_size As IntPtr
    Dim cpval As IntPtr
End Structure
Public Structure TERR_INFO
    Dim errcode As Integer
    Dim errtext As IntPtr
End Structure
''' <summary>
''' ccode points to a value whose encoding is named by ccode_fmt; the display code passes both to
''' dsh_edit_vdval. ppara_list holds ppara_count pointers to TFPP_PARA records, and a count of 0
''' means the list is never read.
''' </summary>
Public Structure TFPP_CCODE
    Dim ccode_fmt As Integer
    Dim ccode_size As Integer
    Dim max_ccode_size As Integer
    Dim ccode As IntPtr
    Dim ppara_count As Integer
    Dim ppara_list As IntPtr
End Structure
''' <summary>
''' ccode_list has the same shape as in the info records used by the message classes: ccode_count
''' pointers, each leading to one TFPP_CCODE.
''' </summary>
Public Structure TFPP_INFO
    Dim index As Integer
    Dim state As Integer
    Dim ppid As IntPtr
    Dim mdln As IntPtr
    Dim softrev As IntPtr
    Dim ccode_count As Integer
    Dim ccode_list As IntPtr
End Structure
''' <summary>
''' One parameter value. ppara points to data in the encoding named by ppara_fmt, and the display
''' code hands that pair to dsh_edit_vdval to produce text.
''' </summary>
Public Structure TFPP_PARA
    Dim ppara_fmt As Integer
    Dim ppara_size As Integer
    Dim max_ppara_size As Integer
    Dim ppara As IntPtr
End Structure
Public Structure TLIMIT_ERR_INFO
    Dim vid As UInteger
    Dim lvack As Integer
    Dim lmt_count As Integer
    Dim limit_id As IntPtr
    Dim limitack As IntPtr
End Structure
Public Structure TLIMIT_ERR_LIST
    Dim vlaack As Integer
    Dim err_count As Integer
    Dim limit_list As IntPtr
End Structure
Public Structure TLIMIT_ID_INFO
    Dim limit_id As Integer
    Dim upperdb As IntPtr
    Dim lowerdb As IntPtr
End Structure
Public Structure TLIMIT_INFO
    Dim vid As UInteger
    Dim limit_count As Integer
    Dim limitid_list As IntPtr
    Dim format As Integer
    Dim asize As Integer
End Structure
Public Structure TLIMIT_LIST
    Dim vid_count As Integer
    Dim limit_list As IntPtr
End Structure
Public Structure TLIMIT_RSP_INFO
    Dim vid As UInteger
    Dim units As IntPtr
    Dim format As Integer
    Dim asize As Integer
    Dim limit_min As IntPtr
    Dim limit_max As IntPtr
    Dim limit_count As Integer
    Dim limitid_list As IntPtr
End Structure
Public Structure TLIMIT_RSP_LIST
    Dim vid_count As Integer
    Dim limit_list As IntPtr
End Structure
Public Structure TMTRL_OUT_SPEC
    Dim src_carid As IntPtr
    Dim src_slot_count As Integer
    Dim src_slotid_list As IntPtr
    Dim dst_carid As IntPtr
    Dim dst_slot_count As Integer
    Dim dst_slotid_list As IntPtr
End Structure
Public Structure TMTRL_OUT_STAT
    Dim mtrl_status As Integer
    Dim carid As IntPtr
    Dim slot_count As Integer
    Dim slotid_list As IntPtr
End Structure
Public Structure TOBJ_ATTR_INFO
    Dim attrid As IntPtr
    Dim attrid_index As Integer
    Dim attrdata As IntPtr
End Structure
Public Structure TOBJ_ERR_INFO
    Dim objack As Integer
    Dim err_count As Integer
    Dim err_list As IntPtr
End Structure
Public Structure TOBJ_S14_ERR_INFO
    Dim objspec As IntPtr
    Dim attr_count As Integer
    Dim attr_list As IntPtr
    Dim objack As Integer
    Dim err_count As Integer
    Dim err_list As IntPtr
End Structure
Public Structure TOUT_RULE
    Dim status As Integer
    Dim fmt As Integer
    Dim asize As Integer
    Dim value As IntPtr
End Structure
Public Structure TPAUSE_EVENT
    Dim ce_count As Integer
    Dim ceid_list As IntPtr
End Structure
Public Structure TPORTG_INFO
    Dim portgrpaction As IntPtr
    Dim portgrpname As IntPtr
    Dim pn_count As Integer
    Dim pn_list As IntPtr
End Structure
Public Structure TPORTG_PARA
    Dim paramname As IntPtr
    Dim pval_fmt As Integer
    Dim pval_size As Integer
    Dim paramval As IntPtr
End Structure
Public Structure TPORT_INFO
    Dim portaction As IntPtr
    Dim ptn As Integer
    Dim pn_count As Integer
    Dim pn_list As IntPtr
End Structure
Public Structure TPORT_PARA
    Dim paramname As IntPtr
    Dim pval_fmt As Integer
    Dim pval_size As Integer
    Dim paramval As IntPtr
End Structure
Public Structure TPPID_LIST
    Dim count As Integer
    Dim ppid_list As IntPtr
End Structure
Public Structure TPPINQ_INFO
    Dim ppid As IntPtr
    Dim length As Integer
End Structure
Public Structure TPP_INFO
    Dim ppid As IntPtr
    Dim ppbody As IntPtr
End Structure
''' <summary>
''' One verification entry. The display code reads ackc7a and seqnum as plain integers and errw7 as
''' a pointer to an ANSI string.
''' </summary>
Public Structure TPP_PVS_INFO
    Dim ackc7a As Integer
    Dim seqnum As Integer
    Dim errw7 As IntPtr
End Structure
''' <summary>
''' err_list holds err_count pointers to TPP_PVS_INFO. Senders build it with DshInitTPP_PVS_LIST,
''' giving ppid and a count, then add entries with DshPutTPP_PVS_LIST and release it with
''' DshFreeTPP_PVS_LIST.
''' </summary>
Public Structure TPP_PVS_LIST
    Dim ppid As IntPtr
    Dim err_count As Integer
    Dim err_list As IntPtr
End Structure
Public Structure TPRJ_CMD_ERR_INFO
    Dim prjobid As IntPtr
    Dim acka As Integer
    Dim err_count As Integer
    Dim err_list As IntPtr
End Structure
Public Structure TPRJ_CMD_INFO
    Dim prjobid As IntPtr
    Dim cmd As IntPtr
    Dim cmd_index As Integer
    Dim cp_count As Integer
    Dim cp_list As IntPtr
End Structure
Public Structure TPRJ_DEQ_ERR_INFO
    Dim prj_count As Integer
    Dim prj_list As IntPtr
    Dim acka As Integer
    Dim err_count As Integer
    Dim err_list As IntPtr
End Structure
Public Structure TPRJ_DEQ_INFO
    Dim prj_count As Integer
    Dim prj_list As IntPtr
End Structure
Public Structure TPRJ_ERR_INFO
    Dim prj_count As Integer
    Dim prj_list As IntPtr
    Dim acka As Integer
    Dim err_count As Integer
    Dim err_list As IntPtr
End Structure

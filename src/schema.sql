-- The shop database tables and columns that the client reads and writes.
CREATE TABLE med_shop_mast (msm_customerid varchar(50), msm_fwid varchar(200), msm_rad_lic_no varchar(50), msm_prod_code varchar(200), msm_default int, msm_rcver varchar(20), msm_api_token varchar(500));
CREATE TABLE med_type_master (mtm_type_code int, mtm_type_active char(1));
CREATE TABLE rsm_role_master (rrm_role_id int, rrm_role_name varchar(100));
CREATE TABLE rsm_employee_master (rem_emp_id int, rem_emp_userid varchar(100), rem_active char(1), rem_role_id int, rem_notify_enbsts char(1));
CREATE TABLE med_local_system (mls_ctr_code varchar(50));
CREATE TABLE current_user_login_info (culi_user_id int, culi_counter_code varchar(50));
CREATE TABLE push_notify_list (pnl_id serial PRIMARY KEY, pnl_type varchar(100), pnl_title varchar(500), pnl_message text, pnl_content_type varchar(50), pnl_routing_key varchar(500), pnl_manipulate_state char(1), pnl_serial bigint, pnl_others text, pnl_ismandatory char(1));
CREATE TABLE push_notify_list_userwise (pnlu_id serial PRIMARY KEY, pnlu_userid int, pnlu_pnl_id int, pnlu_shown_sts char(1));
CREATE TABLE med_lic_history ();
CREATE TABLE solbenia_patch_history (gph_versionno varchar(20), gph_downloadlink varchar(500), gph_releasenoteslink varchar(500), gph_status char(1));
CREATE TABLE ta_orderno (tao_email_id varchar(200), tao_is_auto char(1));
CREATE TABLE mpesa_process_queue (mpq_ns_id varchar(100), mpq_json_msg text, mpq_status varchar(20), mpq_mobile_no varchar(20));
CREATE TABLE upi_txn_dtl (utd_pos_txnid varchar(100), utd_payer_vpa varchar(200), utd_idfc_txnid varchar(100), utd_txn_status varchar(50), utd_txn_desc varchar(500));
CREATE TABLE finja_txn_dtl (ftd_txncode varchar(100), ftd_status varchar(50), ftd_txn_desc varchar(500));
CREATE TABLE alert_product_notify (apn_message text, apn_submit_time timestamp, apn_status char(1), apn_db_name varchar(100));

-- Enables or disables an add-on; @RESULT is "status##message", status 1 for success.
CREATE FUNCTION sp_enable_addon("ADDON_CODE" varchar, "ENABLESTATE" varchar, OUT "RESULT" varchar) LANGUAGE sql AS $$
  SELECT CASE WHEN "ENABLESTATE" IN ('0', '1') THEN '1##Add-on ' || "ADDON_CODE" || ' set to ' || "ENABLESTATE"
              ELSE '0##Invalid state ' || coalesce("ENABLESTATE", '') END
$$;

Namespace AutoprovConsts
Public Enum dbTables
    ninja_agents
    ninja_schemes
    ninja_files
    ninja_groups
    ninja_accounts
    ninja_account_credentials
    ninja_params
    ninja_poll_reload
    ninja_poll_messages
    ninja_message_editor
    ninja_keys_license_codes
    ninja_keys_license_codes_params
    ninja_keys_license_codes_phoneids
    ninja_keys_license_codes_logs
    ninja_keys_license_codes_phoneids_deletes
    ninja_keys_request_customers
End Enum

''' <summary>
''' The kind of a row of ninja_params (its paramsType column).
''' </summary>
Public Enum ParamsTypes
    EditorCustomParams = 1
    ErrorParams = 2
End Enum

''' <summary>
''' The message an error params row answers (its messageType column).
''' </summary>
Public Enum MessageTypes
    NotSet = 0
    GlobalError = 1
End Enum

Public Enum fetchUrlSequence
    NotSet = 0
End Enum
End Namespace
